/*
 * Declares the Refit contract for spot account and trading calls. It mixes /api/v3 and /sapi/v1
 * routes, which all resolve against the one base address the Refit client was built with. Reads
 * are GETs whose parameter objects Refit puts in the query string. Writes use [Query] so POST and
 * DELETE send their fields in the query string rather than a body. The listen-key calls are the
 * only sequence: create first, then ping or close with the returned key.
 */
using BinanceAPI.Models.Trading;
using BinanceAPI.QueryParams;
using Refit;
using System.Threading;
using System.Threading.Tasks;

namespace BinanceAPI;

public interface IBinanceSpotTradingApi
{
    [Get("/api/v3/account")]
    Task<ApiResponse<BinanceAccountInformation>> GetAccountInformationAsync(BinanceQueryParams queryParams, CancellationToken cancellation);

    /// <summary>
    /// This has the same name and parameter type as the portfolio-margin rebates call and differs
    /// only by its /sapi/v1 path prefix.
    /// </summary>
    [Get("/sapi/v1/apiReferral/ifNewUser")]
    Task<ApiResponse<BinanceUserRebatesInfo>> GetUserRebatesInfoAsync(BinanceUserRebatesInfoQueryParams queryParams, CancellationToken cancellation);

    /// <summary>
    /// This takes no parameter object. The key comes back in BinanceListenKey and is then passed as
    /// the listenKey string to ping and close.
    /// </summary>
    [Post("/api/v3/userDataStream")]
    Task<ApiResponse<BinanceListenKey>> CreateListenKeyAsync(CancellationToken cancellation);

    [Put("/api/v3/userDataStream?listenKey={listenKey}")]
    Task<ApiResponse<object>> PingListenKeyAsync(string listenKey, CancellationToken cancellation);

    [Delete("/api/v3/userDataStream?listenKey={listenKey}")]
    Task<ApiResponse<object>> CloseListenKeyAsync(string listenKey, CancellationToken cancellation);

    [Get("/api/v3/openOrders")]
    Task<ApiResponse<BinanceOrder[]>> GetCurrentOpenOrdersAsync(BinanceOpenOrdersQueryParams queryParams, CancellationToken cancellation);

    [Get("/api/v3/allOrders")]
    Task<ApiResponse<BinanceOrder[]>> GetAllOrdersAsync(BinanceOrdersQueryParams queryParams, CancellationToken cancellation);

    /// <summary>
    /// Placing and querying an order share the /api/v3/order path, and the HTTP verb alone selects
    /// the action. Cancelling uses the same path with DELETE.
    /// </summary>
    [Post("/api/v3/order")]
    Task<ApiResponse<BinanceOrder>> NewOrderAsync([Query] BinanceNewOrderQueryParams queryParams, CancellationToken cancellation);

    [Get("/api/v3/order")]
    Task<ApiResponse<BinanceOrder>> QueryOrderAsync(BinanceOrderQueryParams queryParams, CancellationToken cancellation);

    [Post("/api/v3/order/oco")]
    Task<ApiResponse<BinanceOCO>> NewOcoAsync([Query] BinanceNewOCOQueryParams queryParams, CancellationToken cancellation);

    [Delete("/api/v3/order")]
    Task<ApiResponse<BinanceOrder>> CancelOrderAsync([Query] BinanceCancelOrderQueryParams queryParams, CancellationToken cancellation);

    [Delete("/api/v3/openOrders")]
    Task<ApiResponse<BinanceCancelAllOrdersResult>> CancelAllOrdersAsync([Query] BinanceCancelAllOrdersOnSymbolQueryParams queryParams, CancellationToken cancellation);

    [Get("/api/v3/myTrades")]
    Task<ApiResponse<BinanceAccountTrade[]>> GetAccountTradesAsync(BinanceAccountTradesQueryParams queryParams, CancellationToken cancellation);

    [Get("/sapi/v1/capital/deposit/hisrec")]
    Task<ApiResponse<BinanceDeposit[]>> GetDepositHistoryAsync(BinanceDepositHistoryQueryParams queryParams, CancellationToken cancellation);

    [Get("/sapi/v1/capital/withdraw/history")]
    Task<ApiResponse<BinanceWithdraw[]>> GetWithdrawHistoryAsync(BinanceWithdrawHistoryQueryParams queryParams, CancellationToken cancellation);

    /// <summary>
    /// This /sapi/v1 write carries its fields in the query string through [Query], like the order
    /// calls, and binds the reply into BinanceTransferResult.
    /// </summary>
    [Post("/sapi/v1/futures/transfer")]
    Task<ApiResponse<BinanceTransferResult>> TransferAsync([Query] BinanceTransferQueryParams queryParams, CancellationToken cancellation);
}
