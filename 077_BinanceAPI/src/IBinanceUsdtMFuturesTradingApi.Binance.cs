/*
 * Declares the USDT-margined futures account and trading endpoints as a Refit interface. They
 * cover account state, listen keys for the user data stream, regular and algo orders, trades,
 * positions and account settings. Read calls are GETs, and Refit flattens their query-parameter
 * objects into the query string by default. The POST and DELETE calls mark those objects with
 * [Query], so they travel as query parameters rather than as a request body. Every method returns
 * an ApiResponse wrapper and leaves the status and error checks to the caller.
 */
using BinanceAPI.Models.MarketData;
using BinanceAPI.Models.Trading;
using BinanceAPI.QueryParams;

using Refit;

namespace BinanceAPI;

public interface IBinanceUsdtMFuturesTradingApi
{
    /// <summary>
    /// Takes no query object, so the request carries no parameters.
    /// </summary>
    [Get("/fapi/v1/assetIndex")]                                                                    Task<ApiResponse<BinanceAssetIndex[]>> GetAssetIndicesAsync(CancellationToken cancellation);
    /// <summary>
    /// The plain BinanceQueryParams type is shared with the position, leverage bracket, position
    /// mode and multi-assets mode reads, so all of these accept the same parameter set.
    /// </summary>
    [Get("/fapi/v2/account")]                                                                       Task<ApiResponse<BinanceAccountInformation>> GetAccountInformationAsync(BinanceQueryParams queryParams, CancellationToken cancellation);
    [Get("/fapi/v1/apiReferral/ifNewUser")]                                                         Task<ApiResponse<BinanceUserRebatesInfo>> GetUserRebatesInfoAsync(BinanceUserRebatesInfoQueryParams queryParams, CancellationToken cancellation);
    /// <summary>
    /// Listen-key lifecycle: create the key first. Then pass the returned value to the PUT call to
    /// keep it alive and to the DELETE call to close it. Both of those place the key in the query
    /// string and ignore the response body.
    /// </summary>
    [Post("/fapi/v1/listenKey")]                                                                    Task<ApiResponse<BinanceListenKey>> CreateListenKeyAsync(CancellationToken cancellation);
    [Put("/fapi/v1/listenKey?listenKey={listenKey}")]                                               Task<ApiResponse<object>> PingListenKeyAsync(string listenKey, CancellationToken cancellation);
    [Delete("/fapi/v1/listenKey?listenKey={listenKey}")]                                            Task<ApiResponse<object>> CloseListenKeyAsync(string listenKey, CancellationToken cancellation);
    /// <summary>
    /// Open orders and all orders use separate query types, and the algo variants below reuse these
    /// same types and the BinanceOrder model.
    /// </summary>
    [Get("/fapi/v1/openOrders")]                                                                    Task<ApiResponse<BinanceOrder[]>> GetCurrentOpenOrdersAsync(BinanceOpenOrdersQueryParams queryParams, CancellationToken cancellation);
    [Get("/fapi/v1/allOrders")]                                                                     Task<ApiResponse<BinanceOrder[]>> GetAllOrdersAsync(BinanceOrdersQueryParams queryParams, CancellationToken cancellation);
    /// <summary>
    /// Without [Query], Refit would serialize this object as the POST body; the same attribute does
    /// this for every write call below.
    /// </summary>
    [Post("/fapi/v1/order")]                                                                        Task<ApiResponse<BinanceOrder>> NewOrderAsync([Query] BinanceNewOrderQueryParams queryParams, CancellationToken cancellation);
    [Get("/fapi/v1/order")]                                                                         Task<ApiResponse<BinanceOrder>> QueryOrderAsync(BinanceOrderQueryParams queryParams, CancellationToken cancellation);
    /// <summary>
    /// Sends several orders in one request and returns an array of BinanceOrder records.
    /// </summary>
    [Post("/fapi/v1/batchOrders")]                                                                  Task<ApiResponse<BinanceOrder[]>> PlaceMultipleOrdersAsync([Query] BinancePlaceMultipleOrdersQueryParams queryParams, CancellationToken cancellation);
    [Delete("/fapi/v1/order")]                                                                      Task<ApiResponse<BinanceOrder>> CancelOrderAsync([Query] BinanceCancelOrderQueryParams queryParams, CancellationToken cancellation);
    /// <summary>
    /// Batch cancel and cancel-all on a symbol both return BinanceCancelAllOrdersResult rather than
    /// order records.
    /// </summary>
    [Delete("/fapi/v1/batchOrders")]                                                                Task<ApiResponse<BinanceCancelAllOrdersResult>> CancelOrdersAsync([Query] BinanceCancelOrdersQueryParams queryParams, CancellationToken cancellation);
    [Delete("/fapi/v1/allOpenOrders")]                                                              Task<ApiResponse<BinanceCancelAllOrdersResult>> CancelAllOrdersAsync([Query] BinanceCancelAllOrdersOnSymbolQueryParams queryParams, CancellationToken cancellation);
    /// <summary>
    /// The algo order endpoints mirror the regular order ones with the same parameter and result
    /// types; only the routes differ.
    /// </summary>
    [Get("/fapi/v1/openAlgoOrders")]                                                                Task<ApiResponse<BinanceOrder[]>> GetCurrentOpenAlgoOrdersAsync(BinanceOpenOrdersQueryParams queryParams, CancellationToken cancellation);
    [Get("/fapi/v1/allAlgoOrders")]                                                                 Task<ApiResponse<BinanceOrder[]>> GetAllAlgoOrdersAsync(BinanceOrdersQueryParams queryParams, CancellationToken cancellation);
    [Post("/fapi/v1/algoOrder")]                                                                    Task<ApiResponse<BinanceOrder>> NewAlgoOrderAsync([Query] BinanceNewOrderQueryParams queryParams, CancellationToken cancellation);
    [Get("/fapi/v1/algoOrder")]                                                                     Task<ApiResponse<BinanceOrder>> QueryAlgoOrderAsync(BinanceOrderQueryParams queryParams, CancellationToken cancellation);
    [Delete("/fapi/v1/algoOrder")]                                                                  Task<ApiResponse<BinanceOrder>> CancelAlgoOrderAsync([Query] BinanceCancelOrderQueryParams queryParams, CancellationToken cancellation);
    /// <summary>
    /// The route is algoOpenOrders, which is distinct from the allOpenOrders route used for regular
    /// orders.
    /// </summary>
    [Delete("/fapi/v1/algoOpenOrders")]                                                             Task<ApiResponse<BinanceCancelAllOrdersResult>> CancelAllAlgoOrdersAsync([Query] BinanceCancelAllOrdersOnSymbolQueryParams queryParams, CancellationToken cancellation);
    [Get("/fapi/v1/userTrades")]                                                                    Task<ApiResponse<BinanceAccountTrade[]>> GetAccountTradesAsync(BinanceAccountTradesQueryParams queryParams, CancellationToken cancellation);
    /// <summary>
    /// Positions come from a v2 route, as account information does; every other endpoint here is
    /// v1.
    /// </summary>
    [Get("/fapi/v2/positionRisk")]                                                                  Task<ApiResponse<BinancePosition[]>> GetPositionsAsync(BinanceQueryParams queryParams, CancellationToken cancellation);
    [Get("/fapi/v1/leverageBracket")]                                                               Task<ApiResponse<BinanceLeverageInfo[]>> GetLeverageInfoAsync(BinanceQueryParams queryParams, CancellationToken cancellation);
    /// <summary>
    /// Position mode and multi-assets mode each have a GET read and a POST change. Mode and margin
    /// type changes return BinanceResult, while a leverage change returns a BinanceLeverage record.
    /// </summary>
    [Get("/fapi/v1/positionSide/dual")]                                                             Task<ApiResponse<BinancePositionMode>> GetPositionModeAsync(BinanceQueryParams queryParams, CancellationToken cancellation);
    [Post("/fapi/v1/positionSide/dual")]                                                            Task<ApiResponse<BinanceResult>> ChangePositionModeAsync([Query] BinanceChangePositionModeQueryParams queryParams, CancellationToken cancellation);
    /// <summary>
    /// On a GET, [Query] matches Refit's default handling of complex parameters.
    /// </summary>
    [Get("/fapi/v1/income")]                                                                        Task<ApiResponse<BinanceIncome[]>> GetIncomeHistory([Query] BinanceIncomeHistoryQueryParams queryParams, CancellationToken cancellation);
    [Post("/fapi/v1/leverage")]                                                                     Task<ApiResponse<BinanceLeverage>> ChangeLeverageAsync([Query] BinanceChangeLeverageQueryParams queryParams, CancellationToken cancellation);
    [Post("/fapi/v1/marginType")]                                                                   Task<ApiResponse<BinanceResult>> ChangeMarginTypeAsync([Query] BinanceChangeMarginTypeQueryParams queryParams, CancellationToken cancellation);
    [Get("/fapi/v1/multiAssetsMargin")]                                                             Task<ApiResponse<BinanceMultiAssetsMode>> GetMultiAssetsModeAsync(BinanceQueryParams queryParams, CancellationToken cancellation);
    [Post("/fapi/v1/multiAssetsMargin")]                                                            Task<ApiResponse<BinanceResult>> ChangeMultiAssetsModeAsync([Query] BinanceChangeMultiAssetsModeQueryParams queryParams, CancellationToken cancellation);
    /// <summary>
    /// Returns an array of per-symbol configuration records for the given query object.
    /// </summary>
    [Get("/fapi/v1/symbolConfig")]                                                                  Task<ApiResponse<BinanceSymbolConfiguration[]>> GetSymbolsConfiguration([Query] BinanceSymbolConfigurationQueryParams queryParams, CancellationToken cancellation);
}
