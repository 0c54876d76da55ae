using System.Threading;
using System.Threading.Tasks;
using BinanceAPI.Models.Trading;
using BinanceAPI.QueryParams;
using Refit;

namespace BinanceAPI
{
    /// <summary>
    /// Manage orders and account at Binance COIN-M futures.
    /// See: https://developers.binance.com/docs/derivatives/coin-margined-futures/trade
    /// </summary>
    public interface IBinanceCoinMFuturesTradingApi
    {
        /// <summary>
        /// Get account information at Binance COIN-M futures.
        /// Weight: 5.
        /// </summary>
        /// <param name="queryParams">Account query parameters.</param>
        /// <param name="cancellation">Task cancellation token.</param>
        /// <returns>User account information.</returns>
        [Get("/dapi/v1/account")]
        Task<ApiResponse<BinanceAccountInformation>> GetAccountInformationAsync(BinanceQueryParams queryParams, CancellationToken cancellation);

        /// <summary>
        /// Fetch user rebates information
        /// Weight: 1
        /// </summary>
        /// <param name="queryParams">User rebates info query parameters.</param>
        /// <param name="cancellation">Task cancellation token.</param>
        /// <returns>The indicator showing if a broker is a new user</returns>
        [Get("/fapi/v1/apiReferral/ifNewUser")]
        Task<ApiResponse<BinanceUserRebatesInfo>> GetUserRebatesInfoAsync(BinanceUserRebatesInfoQueryParams queryParams, CancellationToken cancellation);

        /// <summary>
        /// Create listen key at Binance COIN-M futures.
        /// Weight: 1
        /// </summary>
        /// <param name="cancellation">Task cancellation token.</param>
        /// <returns>User listen key for private user socket.</returns>
        [Post("/dapi/v1/listenKey")]
        Task<ApiResponse<BinanceListenKey>> CreateListenKeyAsync(CancellationToken cancellation);

        /// <summary>
        /// Ping listen key at Binance COIN-M futures.
        /// Weight: 1.
        /// </summary>
        /// <param name="listenKey">Listen key to update.</param>
        /// <param name="cancellation">Task cancellation token.</param>
        [Put("/dapi/v1/listenKey?listenKey={listenKey}")]
        Task<ApiResponse<object>> PingListenKeyAsync(string listenKey, CancellationToken cancellation);

        /// <summary>
        /// Close listen key at Binance COIN-M futures.
        /// Weight: 1.
        /// </summary>
        /// <param name="listenKey">Listen key to close.</param>
        /// <param name="cancellation">Task cancellation token.</param>
        [Delete("/dapi/v1/listenKey?listenKey={listenKey}")]
        Task<ApiResponse<object>> CloseListenKeyAsync(string listenKey, CancellationToken cancellation);

        /// <summary>
        /// Get all open orders at Binance COIN-M futures.
        /// Weight: 1 for a single symbol; 40 when the symbol parameter is omitted.
        /// </summary>
        /// <param name="queryParams">Open orders query parameters.</param>
        /// <param name="cancellation">Task cancellation token.</param>
        /// <returns>Open user order.</returns>
        [Get("/dapi/v1/openOrders")]
        Task<ApiResponse<BinanceOrder[]>> GetCurrentOpenOrdersAsync(BinanceOpenOrdersQueryParams queryParams, CancellationToken cancellation);

        /// <summary>
        /// Get all user orders at Binance COIN-M futures.
        /// Weight: 5 with symbol.
        /// </summary>
        /// <param name="queryParams">All orders query parameters.</param>
        /// <param name="cancellation">Task cancellation token.</param>
        /// <returns>User orders.</returns>
        [Get("/dapi/v1/allOrders")]
        Task<ApiResponse<BinanceOrder[]>> GetAllOrdersAsync(BinanceOrdersQueryParams queryParams, CancellationToken cancellation);

        /// <summary>
        /// Post a new order at Binance COIN-M futures.
        /// Order with type STOP, parameter timeInForce can be sent (default GTC).
        /// Order with type TAKE_PROFIT, parameter timeInForce can be sent (default GTC).
        /// Condition orders will be triggered when: If parameter `priceProtect`is sent as true:
        /// When price reaches the stopPrice
        /// AND the delta between mark price and latest price is less than a preset value by exchange.
        /// Condition orders will be triggered when:
        /// STOP, STOP_MARKET:
        /// BUY: Last Price ≥ stopPrice
        /// SELL: Last Price ≤ stopPrice
        /// TAKE_PROFIT, TAKE_PROFIT_MARKET:
        /// BUY: Last Price ≤ stopPrice SELL: Last Price ≥ stopPrice
        /// TRAILING_STOP_MARKET:
        /// activationPrice: optional. Activation when Mark Price ≥ activationPrice for long position, and vice versa for short
        /// callbackRate: required. percentage for the distance between highest/lowest mark price and mark price
        /// Weight: 4.
        /// </summary>
        /// <param name="queryParams">Query parameters for placing new order.</param>
        /// <param name="cancellation">Task cancellation token.</param>
        /// <returns>Placed user order.</returns>
        [Post("/dapi/v1/order")]
        Task<ApiResponse<BinanceOrder>> NewOrderAsync([Query] BinanceNewOrderQueryParams queryParams, CancellationToken cancellation);

        /// <summary>
        /// Get a user order at Binance COIN-M futures.
        /// Either `orderId` or `origClientOrderId` must be sent.
        /// Weight: 1.
        /// </summary>
        /// <param name="queryParams">Query parameters to query order.</param>
        /// <param name="cancellation">Task cancellation token.</param>
        /// <returns>Queried user order.</returns>
        [Get("/dapi/v1/order")]
        Task<ApiResponse<BinanceOrder>> QueryOrderAsync(BinanceOrderQueryParams queryParams, CancellationToken cancellation);

        /// <summary>
        /// Post multiple new orders at Binance COIN-M futures.
        /// Parameters required for each order are the same as the parameters for the New Order endpoint.
        /// Weight: 5.
        /// </summary>
        /// <param name="queryParams">Multiple orders query parameters.</param>
        /// <param name="cancellation">Task cancellation token.</param>
        /// <returns>Placed user orders.</returns>
        [Post("/dapi/v1/batchOrders")]
        Task<ApiResponse<BinanceOrder[]>> PlaceMultipleOrdersAsync([Query] BinancePlaceMultipleOrdersQueryParams queryParams, CancellationToken cancellation);

        /// <summary>
        /// Cancel active order at Binance COIN-M futures.
        /// Either `orderId` or `origClientOrderId` must be sent.
        /// Weight: 1.
        /// </summary>
        /// <param name="queryParams">Query parameters to cancel order.</param>
        /// <param name="cancellation">Task cancellation token.</param>
        /// <returns>Cancelled order.</returns>
        [Delete("/dapi/v1/order")]
        Task<ApiResponse<BinanceOrder>> CancelOrderAsync([Query] BinanceCancelOrderQueryParams queryParams, CancellationToken cancellation);

        /// <summary>
        /// Cancel multiple active orders at Binance COIN-M futures.
        /// Either `orderId` or `origClientOrderId` must be sent.
        /// Weight: 1.
        /// </summary>
        /// <param name="queryParams">Query parameters to cancel orders.</param>
        /// <param name="cancellation">Task cancellation token.</param>
        /// <returns>Cancelled orders.</returns>
        [Delete("/dapi/v1/batchOrders")]
        Task<ApiResponse<BinanceCancelAllOrdersResult>> CancelOrdersAsync([Query] BinanceCancelOrdersQueryParams queryParams, CancellationToken cancellation);

        /// <summary>
        /// Cancel all active orders at Binance COIN-M futures.
        /// Weight: 1.
        /// </summary>
        /// <param name="queryParams">Query parameters to cancel orders on symbol.</param>
        /// <param name="cancellation">Task cancellation token.</param>
        /// <returns>Cancelled orders.</returns>
        [Delete("/dapi/v1/allOpenOrders")]
        Task<ApiResponse<BinanceCancelAllOrdersResult>> CancelAllOrdersAsync([Query] BinanceCancelAllOrdersOnSymbolQueryParams queryParams, CancellationToken cancellation);

        /// <summary>
        /// Get all open algo orders at Binance COIN-M futures.
        /// Weight: 1 for a single symbol; 80 when the symbol parameter is omitted.
        /// </summary>
        /// <param name="queryParams">Open orders query parameters.</param>
        /// <param name="cancellation">Task cancellation token.</param>
        /// <returns>Open user algo orders.</returns>
        [Get("/dapi/v1/openAlgoOrders")]
        Task<ApiResponse<BinanceOrder[]>> GetCurrentOpenAlgoOrdersAsync(BinanceOpenOrdersQueryParams queryParams, CancellationToken cancellation);

        /// <summary>
        /// Get all user algo orders at Binance COIN-M futures.
        /// Weight: 5 with symbol
        /// Weight: 40 without symbol.
        /// </summary>
        /// <param name="queryParams">All orders query parameters.</param>
        /// <param name="cancellation">Task cancellation token.</param>
        /// <returns>User algo orders.</returns>
        [Get("/dapi/v1/allAlgoOrders")]
        Task<ApiResponse<BinanceOrder[]>> GetAllAlgoOrdersAsync(BinanceOrdersQueryParams queryParams, CancellationToken cancellation);

        /// <summary>
        /// Post a new algo order at Binance COIN-M futures.
        /// Condition orders will be triggered when triggerPrice reaches actual prices.
        /// STOP:
        /// BUY: Last Price ≥ triggerPrice
        /// SELL: Last Price ≤ triggerPrice
        /// STOP_MARKET:
        /// BUY: Last Price ≥ triggerPrice
        /// SELL: Last Price ≤ triggerPrice
        /// TAKE_PROFIT:
        /// BUY: Last Price ≤ triggerPrice
        /// SELL: Last Price ≥ triggerPrice
        /// TAKE_PROFIT_MARKET:
        /// BUY: Last Price ≤ triggerPrice
        /// SELL: Last Price ≥ triggerPrice
        /// TRAILING_STOP_MARKET:
        /// BUY: the lowest price after order placed ≤ activatePrice,
        /// and the latest price > the lowest price * (1 + callbackRate)
        /// SELL: the highest price after order placed ≥ activatePrice,
        /// and the latest price < the highest price * (1 - callbackRate).
        /// Weight: 4.
        /// </summary>
        /// <param name="queryParams">Query parameters for placing new algo order.</param>
        /// <param name="cancellation">Task cancellation token.</param>
        /// <returns>Placed user algo order.</returns>
        [Post("/dapi/v1/algoOrder")]
        Task<ApiResponse<BinanceOrder>> NewAlgoOrderAsync([Query] BinanceNewOrderQueryParams queryParams, CancellationToken cancellation);

        /// <summary>
        /// Query a user algo order at Binance COIN-M futures.
        /// If the queried order has state CANCELED or EXPIRED, then it may be purged from the database and the query result might actually not be found.
        /// Weight: 1.
        /// </summary>
        /// <param name="queryParams">Query parameters to query algo order.</param>
        /// <param name="cancellation">Task cancellation token.</param>
        /// <returns>Queried user algo order.</returns>
        [Get("/dapi/v1/algoOrder")]
        Task<ApiResponse<BinanceOrder>> QueryAlgoOrderAsync(BinanceOrderQueryParams queryParams, CancellationToken cancellation);

        /// <summary>
        /// Cancel active algo order at Binance COIN-M futures.
        /// Weight: 1.
        /// </summary>
        /// <param name="queryParams">Query parameters to cancel algo order.</param>
        /// <param name="cancellation">Task cancellation token.</param>
        /// <returns>Cancelled algo order.</returns>
        [Delete("/dapi/v1/algoOrder")]
        Task<ApiResponse<BinanceOrder>> CancelAlgoOrderAsync([Query] BinanceCancelOrderQueryParams queryParams, CancellationToken cancellation);

        /// <summary>
        /// Cancel all active algo orders at Binance COIN-M futures.
        /// Weight: 1.
        /// </summary>
        /// <param name="queryParams">Query parameters to cancel orders on symbol.</param>
        /// <param name="cancellation">Task cancellation token.</param>
        /// <returns>Cancelled algo orders.</returns>
        [Delete("/dapi/v1/algoOpenOrders")]
        Task<ApiResponse<BinanceCancelAllOrdersResult>> CancelAllAlgoOrdersAsync([Query] BinanceCancelAllOrdersOnSymbolQueryParams queryParams, CancellationToken cancellation);

        /// <summary>
        /// Get a user trades at Binance COIN-M futures.
        /// Weight: 5.
        /// </summary>
        /// <param name="queryParams">Account trades query parameters.</param>
        /// <param name="cancellation">Task cancellation token.</param>
        /// <returns>User account trades.</returns>
        [Get("/dapi/v1/userTrades")]
        Task<ApiResponse<BinanceAccountTrade[]>> GetAccountTradesAsync(BinanceAccountTradesQueryParams queryParams, CancellationToken cancellation);

        /// <summary>
        /// Get a positions at Binance COIN-M futures.
        /// Weight: 1 for a single symbol; 40 when the symbol is omitted.
        /// </summary>
        /// <param name="queryParams">Position query parameters.</param>
        /// <param name="cancellation">Task cancellation token.</param>
        [Get("/dapi/v1/positionRisk")]
        Task<ApiResponse<BinancePosition[]>> GetPositionsAsync(BinanceQueryParams queryParams, CancellationToken cancellation);

        /// <summary>
        /// Get notional and leverage brackets.
        /// Weight: 1.
        /// </summary>
        /// <param name="queryParams">Leverage information query parameters.</param>
        /// <param name="cancellation">Task cancellation token.</param>
        [Get("/dapi/v2/leverageBracket")]
        Task<ApiResponse<BinanceLeverageInfo[]>> GetLeverageInfoAsync(BinanceQueryParams queryParams, CancellationToken cancellation);

        /// <summary>
        /// Get user position configuration.
        /// Weight: 30.
        /// </summary>
        /// <param name="queryParams">Position configuration query parameters.</param>
        /// <param name="cancellation">Task cancellation token.</param>
        /// <returns>User position mode (single or dual).</returns>
        [Get("/dapi/v1/positionSide/dual")]
        Task<ApiResponse<BinancePositionMode>> GetPositionModeAsync(BinanceQueryParams queryParams, CancellationToken cancellation);

        /// <summary>
        /// Change user position configuration.
        /// Weight: 1.
        /// </summary>
        /// <param name="queryParams">Change configuration query parameters.</param>
        /// <param name="cancellation">Task cancellation token.</param>
        /// <returns>Success or error.</returns>
        [Post("/dapi/v1/positionSide/dual")]
        Task<ApiResponse<BinanceResult>> ChangePositionModeAsync([Query] BinanceChangePositionModeQueryParams queryParams, CancellationToken cancellation);

        /// <summary>
        /// Get income history at Binance COIN-M futures.
        /// Weight: 1.
        /// </summary>
        /// <param name="queryParams">Income history query parameters.</param>
        /// <param name="cancellation">Task cancellation token.</param>
        /// <returns>User income history for futures account.</returns>
        [Get("/dapi/v1/income")]
        Task<ApiResponse<BinanceIncome[]>> GetIncomeHistory([Query] BinanceIncomeHistoryQueryParams queryParams, CancellationToken cancellation);

        /// <summary>
        /// Change user initial leverage.
        /// Weight: 1.
        /// </summary>
        /// <param name="queryParams">Leverage change query parameters.</param>
        /// <param name="cancellation">Task cancellation token.</param>
        /// <returns>Leverage change result.</returns>
        [Post("/dapi/v1/leverage")]
        Task<ApiResponse<BinanceLeverage>> ChangeLeverageAsync([Query] BinanceChangeLeverageQueryParams queryParams, CancellationToken cancellation);

        /// <summary>
        /// Change user margin type in exact symbol.
        /// Weight: 1.
        /// </summary>
        /// <param name="queryParams">Margin type change query parameters.</param>
        /// <param name="cancellation">Task cancellation token.</param>
        /// <returns>Success or error.</returns>
        [Post("/dapi/v1/marginType")]
        Task<ApiResponse<BinanceResult>> ChangeMarginTypeAsync([Query] BinanceChangeMarginTypeQueryParams queryParams, CancellationToken cancellation);
    }
}
