/*
 * Declares the Refit contract for the portfolio-margin REST calls under /papi/v1. Refit builds the
 * implementation at runtime and turns each attribute into an HTTP verb plus a path relative to the
 * client's base address. Each parameter object becomes query-string values. Every call returns an
 * ApiResponse<T>, so an HTTP error status comes back inside the response object with its error
 * instead of being thrown. The interface holds no state, and only the listen-key calls need an
 * order: the key from CreateListenKeyAsync is the input to PingListenKeyAsync and
 * CloseListenKeyAsync.
 */
using BinanceAPI.Models.Trading;
using BinanceAPI.QueryParams;
using Refit;
using System.Threading;
using System.Threading.Tasks;

namespace BinanceAPI;

/// <summary>
/// The path segment after /papi/v1 picks the book a method acts on: um, cm or margin. The um and cm
/// groups mirror each other, so when changing one side's signature, check its counterpart on the
/// other.
/// </summary>
public interface IBinancePortfolioMarginApi
{
    /// <summary>
    /// This is a GET with an unattributed complex parameter. Refit flattens the object's public
    /// properties into the query string, the same place the explicit [Query] methods below put
    /// theirs.
    /// </summary>
    [Get("/papi/v1/apiReferral/ifNewUser")]
    Task<ApiResponse<BinanceUserRebatesInfo>> GetUserRebatesInfoAsync(BinanceUserRebatesInfoQueryParams queryParams, CancellationToken cancellation);

    /// <summary>
    /// [Query] is needed on POST and DELETE. Without it Refit would serialize a complex parameter
    /// as the request body, and the order fields would no longer travel in the query string.
    /// </summary>
    [Post("/papi/v1/um/order")]
    Task<ApiResponse<BinanceOrder>> NewUmOrderAsync([Query] BinanceNewOrderQueryParams queryParams, CancellationToken cancellation);

    [Post("/papi/v1/cm/order")]
    Task<ApiResponse<BinanceOrder>> NewCmOrderAsync([Query] BinanceNewOrderQueryParams queryParams, CancellationToken cancellation);

    /// <summary>
    /// This uses the same parameter type as the um and cm order calls, so one
    /// BinanceNewOrderQueryParams instance can target any of the three books; only the path
    /// differs.
    /// </summary>
    [Post("/papi/v1/margin/order")]
    Task<ApiResponse<BinanceOrder>> NewMarginOrderAsync([Query] BinanceNewOrderQueryParams queryParams, CancellationToken cancellation);

    /// <summary>
    /// The response deserializes into BinanceOCO, not BinanceOrder. The matching cancel is
    /// CancelMarginOcoAsync, which targets the orderList path.
    /// </summary>
    [Post("/papi/v1/margin/order/oco")]
    Task<ApiResponse<BinanceOCO>> NewMarginOcoAsync([Query] BinanceNewOCOQueryParams queryParams, CancellationToken cancellation);

    /// <summary>
    /// Borrow and repay both return BinanceTransaction but take separate parameter types, so their
    /// query fields can change independently.
    /// </summary>
    [Post("/papi/v1/marginLoan")]
    Task<ApiResponse<BinanceTransaction>> MarginBorrowAsync([Query] BinanceBorrowQueryParams queryParams, CancellationToken cancellation);

    [Post("/papi/v1/repayLoan")]
    Task<ApiResponse<BinanceTransaction>> MarginRepayAsync([Query] BinanceRepayQueryParams queryParams, CancellationToken cancellation);

    // =============================================
    // PORTFOLIO MARGIN CONDITIONAL/ALGO ORDERS
    // =============================================

    [Post("/papi/v1/um/algo/order")]
    Task<ApiResponse<BinanceOrder>> NewUmAlgoOrderAsync([Query] BinanceNewOrderQueryParams queryParams, CancellationToken cancellation);

    /// <summary>
    /// The cm side uses the conditional path segment where the um side uses algo, while both reuse
    /// BinanceNewOrderQueryParams and BinanceOrder.
    /// </summary>
    [Post("/papi/v1/cm/conditional/order")]
    Task<ApiResponse<BinanceOrder>> NewCmConditionalOrderAsync([Query] BinanceNewOrderQueryParams queryParams, CancellationToken cancellation);

    // =============================================
    // CANCELLING ORDERS
    // =============================================
    [Delete("/papi/v1/um/order")]
    Task<ApiResponse<BinanceOrder>> CancelUmOrderAsync([Query] BinanceCancelOrderQueryParams queryParams, CancellationToken cancellation);

    /// <summary>
    /// Every allOpenOrders route in this group takes the symbol-scoped parameter type and
    /// deserializes into BinanceCancelAllOrdersResult rather than an order.
    /// </summary>
    [Delete("/papi/v1/um/allOpenOrders")]
    Task<ApiResponse<BinanceCancelAllOrdersResult>> CancelAllUmOrdersAsync([Query] BinanceCancelAllOrdersOnSymbolQueryParams queryParams, CancellationToken cancellation);

    [Delete("/papi/v1/um/algo/order")]
    Task<ApiResponse<BinanceOrder>> CancelUmAlgoOrderAsync([Query] BinanceCancelOrderQueryParams queryParams, CancellationToken cancellation);

    [Delete("/papi/v1/um/algo/allOpenOrders")]
    Task<ApiResponse<BinanceCancelAllOrdersResult>> CancelAllUmAlgoOrdersAsync([Query] BinanceCancelAllOrdersOnSymbolQueryParams queryParams, CancellationToken cancellation);

    [Delete("/papi/v1/cm/conditional/order")]
    Task<ApiResponse<BinanceOrder>> CancelCmConditionalOrderAsync([Query] BinanceCancelOrderQueryParams queryParams, CancellationToken cancellation);

    [Delete("/papi/v1/cm/conditional/allOpenOrders")]
    Task<ApiResponse<BinanceCancelAllOrdersResult>> CancelAllCmConditionalOrdersAsync([Query] BinanceCancelAllOrdersOnSymbolQueryParams queryParams, CancellationToken cancellation);

    [Delete("/papi/v1/cm/order")]
    Task<ApiResponse<BinanceOrder>> CancelCmOrderAsync([Query] BinanceCancelOrderQueryParams queryParams, CancellationToken cancellation);

    [Delete("/papi/v1/cm/allOpenOrders")]
    Task<ApiResponse<BinanceCancelAllOrdersResult>> CancelAllCmOrdersAsync([Query] BinanceCancelAllOrdersOnSymbolQueryParams queryParams, CancellationToken cancellation);

    [Delete("/papi/v1/margin/order")]
    Task<ApiResponse<BinanceOrder>> CancelMarginOrderAsync([Query] BinanceCancelOrderQueryParams queryParams, CancellationToken cancellation);

    [Delete("/papi/v1/margin/allOpenOrders")]
    Task<ApiResponse<BinanceCancelAllOrdersResult>> CancelAllMarginOrdersAsync([Query] BinanceCancelAllOrdersOnSymbolQueryParams queryParams, CancellationToken cancellation);

    /// <summary>
    /// The OCO cancel is a DELETE on orderList, not on order/oco where the OCO is placed, and it
    /// takes BinanceCancelOCOQueryParams instead of the single-order cancel type.
    /// </summary>
    [Delete("/papi/v1/margin/orderList")]
    Task<ApiResponse<BinanceOCO>> CancelMarginOcoAsync([Query] BinanceCancelOCOQueryParams queryParams, CancellationToken cancellation);

    // =============================================
    // QUERYING ORDERS
    // =============================================
    [Get("/papi/v1/um/order")]
    Task<ApiResponse<BinanceOrder>> QueryUmOrderAsync(BinanceOrderQueryParams queryParams, CancellationToken cancellation);

    /// <summary>
    /// Single-order lookups for algo and conditional orders use the algoOrder and orderHistory
    /// paths rather than the paths used to place them, yet still bind into one BinanceOrder.
    /// </summary>
    [Get("/papi/v1/um/algo/algoOrder")]
    Task<ApiResponse<BinanceOrder>> QueryUmAlgoOrderAsync(BinanceOrderQueryParams queryParams, CancellationToken cancellation);

    [Get("/papi/v1/cm/conditional/orderHistory")]
    Task<ApiResponse<BinanceOrder>> QueryCmConditionalOrderAsync(BinanceOrderQueryParams queryParams, CancellationToken cancellation);

    /// <summary>
    /// List queries bind into arrays. Open-order routes take BinanceOpenOrdersQueryParams, while
    /// the allOrders-style history routes take BinanceOrdersQueryParams.
    /// </summary>
    [Get("/papi/v1/um/openOrders")]
    Task<ApiResponse<BinanceOrder[]>> GetCurrentUmOpenOrdersAsync(BinanceOpenOrdersQueryParams queryParams, CancellationToken cancellation);

    [Get("/papi/v1/um/algo/openAlgoOrders")]
    Task<ApiResponse<BinanceOrder[]>> GetCurrentUmOpenAlgoOrdersAsync(BinanceOpenOrdersQueryParams queryParams, CancellationToken cancellation);

    [Get("/papi/v1/cm/conditional/openOrders")]
    Task<ApiResponse<BinanceOrder[]>> GetCurrentCmConditionalOpenOrdersAsync(BinanceOpenOrdersQueryParams queryParams, CancellationToken cancellation);

    [Get("/papi/v1/um/allOrders")]
    Task<ApiResponse<BinanceOrder[]>> GetAllUmOrdersAsync(BinanceOrdersQueryParams queryParams, CancellationToken cancellation);

    [Get("/papi/v1/um/algo/allAlgoOrders")]
    Task<ApiResponse<BinanceOrder[]>> GetAllUmAlgoOrdersAsync(BinanceOrdersQueryParams queryParams, CancellationToken cancellation);

    [Get("/papi/v1/cm/conditional/allOrders")]
    Task<ApiResponse<BinanceOrder[]>> GetAllCmConditionalOrdersAsync(BinanceOrdersQueryParams queryParams, CancellationToken cancellation);

    [Get("/papi/v1/cm/order")]
    Task<ApiResponse<BinanceOrder>> QueryCmOrderAsync(BinanceOrderQueryParams queryParams, CancellationToken cancellation);

    [Get("/papi/v1/cm/openOrders")]
    Task<ApiResponse<BinanceOrder[]>> GetCurrentCmOpenOrdersAsync(BinanceOpenOrdersQueryParams queryParams, CancellationToken cancellation);

    [Get("/papi/v1/cm/allOrders")]
    Task<ApiResponse<BinanceOrder[]>> GetAllCmOrdersAsync(BinanceOrdersQueryParams queryParams, CancellationToken cancellation);

    // =============================================
    // ACCOUNT
    // =============================================
    [Get("/papi/v1/balance")]
    Task<ApiResponse<BinanceAccountBalance[]>> GetBalancesAsync(BinanceQueryParams queryParams, CancellationToken cancellation);

    /// <summary>
    /// Three account reads share BinanceAccountInformation as their result type: the unprefixed
    /// path plus the um and cm paths.
    /// </summary>
    [Get("/papi/v1/account")]
    Task<ApiResponse<BinanceAccountInformation>> GetAccountInformationAsync(BinanceQueryParams queryParams, CancellationToken cancellation);

    [Get("/papi/v1/um/account")]
    Task<ApiResponse<BinanceAccountInformation>> GetUmAccountInformationAsync(BinanceQueryParams queryParams, CancellationToken cancellation);

    [Get("/papi/v1/cm/account")]
    Task<ApiResponse<BinanceAccountInformation>> GetCmAccountInformationAsync(BinanceQueryParams queryParams, CancellationToken cancellation);

    /// <summary>
    /// This is the only margin-specific account read. It takes BinanceMaxBorrowQueryParams rather
    /// than the generic BinanceQueryParams.
    /// </summary>
    [Get("/papi/v1/margin/maxBorrowable")]
    Task<ApiResponse<BinanceMaxBorrowable>> GetMaxBorrowableAsync(BinanceMaxBorrowQueryParams queryParams, CancellationToken cancellation);

    [Get("/papi/v1/um/positionRisk")]
    Task<ApiResponse<BinancePosition[]>> GetUmPositionsAsync(BinanceQueryParams queryParams, CancellationToken cancellation);

    [Get("/papi/v1/cm/positionRisk")]
    Task<ApiResponse<BinancePosition[]>> GetCmPositionsAsync(BinanceQueryParams queryParams, CancellationToken cancellation);

    /// <summary>
    /// Leverage changes mirror each other across um and cm, with one parameter type and a
    /// BinanceLeverage result, and send their fields in the query string like order placement.
    /// </summary>
    [Post("/papi/v1/um/leverage")]
    Task<ApiResponse<BinanceLeverage>> ChangeUmLeverageAsync([Query] BinanceChangeLeverageQueryParams queryParams, CancellationToken cancellation);

    [Post("/papi/v1/cm/leverage")]
    Task<ApiResponse<BinanceLeverage>> ChangeCmLeverageAsync([Query] BinanceChangeLeverageQueryParams queryParams, CancellationToken cancellation);

    /// <summary>
    /// Changing the position mode returns BinanceResult. Reading it back is a GET on the same
    /// positionSide/dual path that returns BinancePositionMode.
    /// </summary>
    [Post("/papi/v1/um/positionSide/dual")]
    Task<ApiResponse<BinanceResult>> ChangeUmPositionModeAsync([Query] BinanceChangePositionModeQueryParams queryParams, CancellationToken cancellation);

    [Post("/papi/v1/cm/positionSide/dual")]
    Task<ApiResponse<BinanceResult>> ChangeCmPositionModeAsync([Query] BinanceChangePositionModeQueryParams queryParams, CancellationToken cancellation);

    [Get("/papi/v1/um/positionSide/dual")]
    Task<ApiResponse<BinancePositionMode>> GetUmPositionModeAsync(BinanceQueryParams queryParams, CancellationToken cancellation);

    [Get("/papi/v1/cm/positionSide/dual")]
    Task<ApiResponse<BinancePositionMode>> GetCmPositionModeAsync(BinanceQueryParams queryParams, CancellationToken cancellation);

    [Get("/papi/v1/um/userTrades")]
    Task<ApiResponse<BinanceAccountTrade[]>> GetUmAccountTradesAsync(BinanceAccountTradesQueryParams queryParams, CancellationToken cancellation);

    [Get("/papi/v1/cm/userTrades")]
    Task<ApiResponse<BinanceAccountTrade[]>> GetCmAccountTradesAsync(BinanceAccountTradesQueryParams queryParams, CancellationToken cancellation);

    [Get("/papi/v1/um/leverageBracket")]
    Task<ApiResponse<BinanceLeverageInfo[]>> GetUmLeverageInfoAsync(BinanceQueryParams queryParams, CancellationToken cancellation);

    [Get("/papi/v1/cm/leverageBracket")]
    Task<ApiResponse<BinanceLeverageInfo[]>> GetCmLeverageInfoAsync(BinanceQueryParams queryParams, CancellationToken cancellation);

    /// <summary>
    /// Here [Query] sits on a GET, where Refit already puts a complex object in the query string.
    /// Among the GETs it appears only on this route and the two income routes.
    /// </summary>
    [Get("/papi/v1/um/symbolConfig")]
    Task<ApiResponse<BinanceSymbolConfiguration[]>> GetUmSymbolsConfigurationAsync([Query] BinanceSymbolConfigurationQueryParams queryParams, CancellationToken cancellation);

    /// <summary>
    /// The income methods lack the Async suffix but return Task like the rest, so callers await
    /// them the same way.
    /// </summary>
    [Get("/papi/v1/um/income")]
    Task<ApiResponse<BinanceIncome[]>> GetUmIncomeHistory([Query] BinanceIncomeHistoryQueryParams queryParams, CancellationToken cancellation);

    [Get("/papi/v1/cm/income")]
    Task<ApiResponse<BinanceIncome[]>> GetCmIncomeHistory([Query] BinanceIncomeHistoryQueryParams queryParams, CancellationToken cancellation);

    // =============================================
    // USER DATA STREAMS
    // =============================================
    [Post("/papi/v1/listenKey")]
    Task<ApiResponse<BinanceListenKey>> CreateListenKeyAsync(CancellationToken cancellation);

    /// <summary>
    /// Refit fills the {listenKey} placeholder in the query part of the template from the string
    /// argument, URL-encoding it. The body is bound to object, so the status and error on
    /// ApiResponse are what signal the outcome.
    /// </summary>
    [Put("/papi/v1/listenKey?listenKey={listenKey}")]
    Task<ApiResponse<object>> PingListenKeyAsync(string listenKey, CancellationToken cancellation);

    /// <summary>
    /// This takes the same key string produced by CreateListenKeyAsync and, like ping and create,
    /// sends no parameter object.
    /// </summary>
    [Delete("/papi/v1/listenKey?listenKey={listenKey}")]
    Task<ApiResponse<object>> CloseListenKeyAsync(string listenKey, CancellationToken cancellation);
}
