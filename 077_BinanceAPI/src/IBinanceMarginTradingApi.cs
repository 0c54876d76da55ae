using System.Threading;
using System.Threading.Tasks;
using BinanceAPI.Models.Trading;
using BinanceAPI.QueryParams;
using Refit;

namespace BinanceAPI
{
    /// <summary>
    /// Manage orders and account at Binance Margin.
    /// See: https://developers.binance.com/docs/margin_trading/trade/rest-api
    /// </summary>
    public interface IBinanceMarginTradingApi
    {
        /// <summary>
        /// Get margin account information at Binance Margin.
        /// Weight: 10.
        /// </summary>
        /// <param name="queryParams">Account query parameters.</param>
        /// <param name="cancellation">Task cancellation token.</param>
        /// <returns>User margin account information.</returns>
        [Get("/sapi/v1/margin/account")]
        Task<ApiResponse<BinanceAccountInformation>> GetAccountInformationAsync(BinanceQueryParams queryParams, CancellationToken cancellation);

        /// <summary>
        /// Fetch user rebates information
        /// Weight: 1
        /// </summary>
        /// <param name="queryParams">User rebates info query parameters.</param>
        /// <param name="cancellation">Task cancellation token.</param>
        /// <returns>The indicator showing if a broker is a new user</returns>
        [Get("/sapi/v1/apiReferral/ifNewUser")]
        Task<ApiResponse<BinanceUserRebatesInfo>> GetUserRebatesInfoAsync(BinanceUserRebatesInfoQueryParams queryParams, CancellationToken cancellation);

        /// <summary>
        /// Create listen token at Binance Margin.
        /// </summary>
        /// <param name="cancellation">Task cancellation token.</param>
        /// <returns>User listen token for user socket (cross margin).</returns>
        [Post("/sapi/v1/userListenToken")]
        Task<ApiResponse<BinanceListenToken>> CreateListenTokenAsync(CancellationToken cancellation);

        /// <summary>
        /// Create listen token at Binance Margin.
        /// </summary>
        /// <param name="symbol">Margin symbol.</param>
        /// <param name="isIsolated">Is margin isolated or cross.</param>
        /// <param name="cancellation">Task cancellation token.</param>
        /// <returns>User listen token for user socket.</returns>
        [Post("/sapi/v1/userListenToken")]
        Task<ApiResponse<BinanceListenToken>> CreateListenTokenAsync(string symbol, bool isIsolated, CancellationToken cancellation);

        /// <summary>
        /// Get all open orders at Binance Margin.
        /// Weight: 1 for a single symbol; 10 when the symbol parameter is omitted
        /// </summary>
        /// <param name="queryParams">Open orders query parameters.</param>
        /// <param name="cancellation">Task cancellation token.</param>
        /// <returns>Open user orders.</returns>
        [Get("/sapi/v1/margin/openOrders")]
        Task<ApiResponse<BinanceOrder[]>> GetCurrentOpenOrdersAsync(BinanceOpenOrdersQueryParams queryParams, CancellationToken cancellation);

        /// <summary>
        /// Get all user orders at Binance Margin.
        /// Weight: 10 for a single symbol.
        /// </summary>
        /// <param name="queryParams">All orders query parameters.</param>
        /// <param name="cancellation">Task cancellation token.</param>
        /// <returns>User orders.</returns>
        [Get("/sapi/v1/margin/allOrders")]
        Task<ApiResponse<BinanceOrder[]>> GetAllOrdersAsync(BinanceOrdersQueryParams queryParams, CancellationToken cancellation);

        /// <summary>
        /// Post a new order at Binance Margin.
        /// Weight: 6.
        /// </summary>
        /// <param name="queryParams">Query parameters for placing new order.</param>
        /// <param name="cancellation">Task cancellation token.</param>
        /// <returns>Placed user order.</returns>
        [Post("/sapi/v1/margin/order")]
        Task<ApiResponse<BinanceOrder>> NewOrderAsync([Query] BinanceNewOrderQueryParams queryParams, CancellationToken cancellation);

        /// <summary>
        /// Place a new OCO order.
        /// Weight: 6.
        /// </summary>
        /// <param name="queryParams">OCO orders query parameters.</param>
        /// <param name="cancellation">Task cancellation token.</param>
        /// <returns>OCO orders.</returns>
        [Post("/sapi/v1/margin/order/oco")]
        Task<ApiResponse<BinanceOCO>> NewOcoAsync([Query] BinanceNewOCOQueryParams queryParams, CancellationToken cancellation);

        /// <summary>
        /// Get a user order at Binance Margin.
        /// Either `orderId` or `origClientOrderId` must be sent.
        /// Weight: 2.
        /// </summary>
        /// <param name="queryParams">Query parameters to query order.</param>
        /// <param name="cancellation">Task cancellation token.</param>
        /// <returns>Queried user order.</returns>
        [Get("/sapi/v1/margin/order")]
        Task<ApiResponse<BinanceOrder>> QueryOrderAsync(BinanceOrderQueryParams queryParams, CancellationToken cancellation);

        /// <summary>
        /// Cancel active order at Binance Margin.
        /// Either `orderId` or `origClientOrderId` must be sent.
        /// Weight: 1.
        /// </summary>
        /// <param name="queryParams">Query parameters to cancel order.</param>
        /// <param name="cancellation">Task cancellation token.</param>
        /// <returns>Cancelled order.</returns>
        [Delete("/sapi/v1/margin/order")]
        Task<ApiResponse<BinanceOrder>> CancelOrderAsync([Query] BinanceCancelOrderQueryParams queryParams, CancellationToken cancellation);

        /// <summary>
        /// Cancel all active orders at Binance Margin.
        /// Weight: 1.
        /// </summary>
        /// <param name="queryParams">Query parameters to cancel orders on symbol.</param>
        /// <param name="cancellation">Task cancellation token.</param>
        /// <returns>Cancelled orders.</returns>
        [Delete("/sapi/v1/margin/openOrders")]
        Task<ApiResponse<BinanceCancelAllOrdersResult>> CancelAllOrdersAsync([Query] BinanceCancelAllOrdersOnSymbolQueryParams queryParams, CancellationToken cancellation);

        /// <summary>
        /// Get a user trades at Binance Margin.
        /// Weight: 5.
        /// </summary>
        /// <param name="queryParams">Account trades query parameters.</param>
        /// <param name="cancellation">Task cancellation token.</param>
        /// <returns>User account trades.</returns>
        [Get("/sapi/v1/margin/myTrades")]
        Task<ApiResponse<BinanceAccountTrade[]>> GetAccountTradesAsync(BinanceAccountTradesQueryParams queryParams, CancellationToken cancellation);

        /// <summary>
        /// Get deposit history at Binance Margin.
        /// Weight: 1.
        /// </summary>
        /// <param name="queryParams">Deposit history query parameters.</param>
        /// <param name="cancellation">Task cancellation token.</param>
        /// <returns>User deposit history.</returns>
        [Get("/sapi/v1/capital/deposit/hisrec")]
        Task<ApiResponse<BinanceDeposit[]>> GetDepositHistoryAsync(BinanceDepositHistoryQueryParams queryParams, CancellationToken cancellation);

        /// <summary>
        /// Get withdrawal history at Binance Margin.
        /// Weight: 1.
        /// </summary>
        /// <param name="queryParams">Withdraw history query parameters.</param>
        /// <param name="cancellation">Task cancellation token.</param>
        /// <returns>User withdrawal history.</returns>
        [Get("/sapi/v1/capital/withdraw/history")]
        Task<ApiResponse<BinanceWithdraw[]>> GetWithdrawHistoryAsync(BinanceWithdrawHistoryQueryParams queryParams, CancellationToken cancellation);

        /// <summary>
        /// Get isolated margin account information at Binance Margin.
        /// Weight: 10.
        /// </summary>
        /// <param name="queryParams">Account query parameters.</param>
        /// <param name="cancellation">Task cancellation token.</param>
        /// <returns>Isolated user margin account information.</returns>
        [Get("/sapi/v1/margin/isolated/account")]
        Task<ApiResponse<BinanceIsolatedMarginAccountInformation>> GetIsolatedMarginAccountInformationAsync(BinanceQueryParams queryParams, CancellationToken cancellation);

        /// <summary>
        /// Query isolated margin symbols at Binance Margin
        /// Weight: 10.
        /// </summary>
        /// <param name="queryParams">Account query parameters.</param>
        /// <param name="cancellation">Task cancellation token.</param>
        /// <returns>Isolated margin symbols.</returns>
        [Get("/sapi/v1/margin/isolated/allPairs")]
        Task<ApiResponse<BinanceIsolatedMarginSymbol[]>> GetAllIsolatedMarginSymbolsAsync(BinanceQueryParams queryParams, CancellationToken cancellation);

        /// <summary>
        /// Query maximum borrowable asset at Binance Margin.
        /// Weight: 5.
        /// </summary>
        /// <param name="queryParams">Query parameters for max borrow.</param>
        /// <param name="cancellation">Task cancellation token.</param>
        /// <returns>Max borrowable.</returns>
        [Get("/sapi/v1/margin/maxBorrowable")]
        Task<ApiResponse<BinanceMaxBorrowable>> GetMaxBorrowableAsync(BinanceMaxBorrowQueryParams queryParams, CancellationToken cancellation);

        /// <summary>
        /// Borrow account funds on Binance Margin.
        /// Weight: 10.
        /// </summary>
        /// <param name="queryParams">Query parameters for borrowing funds.</param>
        /// <param name="cancellation">Task cancellation token.</param>
        /// <returns>Transaction of borrowed funds.</returns>
        [Post("/sapi/v1/margin/loan")]
        Task<ApiResponse<BinanceTransaction>> BorrowAsync([Query] BinanceBorrowQueryParams queryParams, CancellationToken cancellation);

        /// <summary>
        /// Repay account borrowed funds on Binance Margin.
        /// Weight: 10.
        /// </summary>
        /// <param name="queryParams">Query parameters for repaying borrowed funds.</param>
        /// <param name="cancellation">Task cancellation token.</param>
        /// <returns>Transaction of repaid borrowed funds.</returns>
        [Post("/sapi/v1/margin/repay")]
        Task<ApiResponse<BinanceTransaction>> RepayAsync([Query] BinanceRepayQueryParams queryParams, CancellationToken cancellation);
    }
}
