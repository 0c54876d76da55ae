/*
 * Wraps Binance coin-margined futures REST calls and runs each one through the shared limiter,
 * charging every request, including the rebate lookup, against the CoinFutures limits key at the
 * caller's priority. Each method passes the limiter a lambda, so the underlying API call, and any
 * query object built inside it, runs only when the limiter invokes it. Order queries, listings and
 * cancel-all go to both the regular and the algo endpoints at the same time and merge the two
 * responses. Single-order methods pick one endpoint from the order type, rewriting the caller's
 * parameter object before the call.
 */
using BinanceAPI.Clients.Abstractions;
using BinanceAPI.Clients.Business;
using BinanceAPI.Clients.Extensions;
using BinanceAPI.Clients.Models;
using BinanceAPI.Clients.Models.ApiLimits;
using BinanceAPI.Converters;
using BinanceAPI.Extensions;
using BinanceAPI.Models.Trading;
using BinanceAPI.QueryParams;
using Newtonsoft.Json;
using StreamConnectionManager.Abstractions;
using System;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;

namespace BinanceAPI.Clients;

/// <summary>
/// Exposes the trading and futures-trading client interfaces over the coin-margined API, using the
/// config, limiter and logger held by the base client.
/// </summary>
public class BinanceCoinMFuturesTradingClient : BinanceClient, IBinanceTradingClient, IBinanceFuturesTradingClient
{
    /// <summary>
    /// Null until the first request; it backs the lazily created API below.
    /// </summary>
    private IBinanceCoinMFuturesTradingApi? tradingApi;
    /// <summary>
    /// Built on first use from Config and Logger, then reused for every later call except the
    /// rebate lookup.
    /// </summary>
    private IBinanceCoinMFuturesTradingApi TradingApi =>
        tradingApi ??= this.CreateTradingApi<IBinanceCoinMFuturesTradingApi>(Config, Logger);

    public BinanceCoinMFuturesTradingClient(BinanceClientConfig config, BinanceApiLimiter apiLimiter, IDebugLogger logger)
        : base(config, apiLimiter, logger)
    {
    }

    /// <summary>
    /// The three listen-key methods take no query parameters beyond the key itself and pass the
    /// cancellation token to both the API call and the limiter.
    /// </summary>
    public Task<BinanceResponse<BinanceListenKey>> CreateListenKeyAsync(BinanceRequestPriority priority, CancellationToken cancellation)
    {
        return Limiter.ApiCall(
           () => TradingApi.CreateListenKeyAsync(cancellation),
           new BinanceApiCallMetadata(BinanceApiLimitsKey.CoinFutures, priority),
           cancellation);
    }

    public Task<BinanceResponse<object>> PingListenKeyAsync(string listenKey, BinanceRequestPriority priority, CancellationToken cancellation)
    {
        return Limiter.ApiCall(
           () => TradingApi.PingListenKeyAsync(listenKey, cancellation),
           new BinanceApiCallMetadata(BinanceApiLimitsKey.CoinFutures, priority),
           cancellation);
    }

    public Task<BinanceResponse<object>> CloseListenKeyAsync(string listenKey, BinanceRequestPriority priority, CancellationToken cancellation)
    {
        return Limiter.ApiCall(
            () => TradingApi.CloseListenKeyAsync(listenKey, cancellation),
            new BinanceApiCallMetadata(BinanceApiLimitsKey.CoinFutures, priority),
            cancellation);
    }

    /// <summary>
    /// An empty BinanceQueryParams is passed where the API expects a query object, here and in the
    /// position, leverage-info and position-mode queries.
    /// </summary>
    public Task<BinanceResponse<BinanceAccountInformation>> GetAccountInformationAsync(BinanceRequestPriority priority, CancellationToken cancellation)
    {
        return Limiter.ApiCall(
            () => TradingApi.GetAccountInformationAsync(new BinanceQueryParams(), cancellation),
            new BinanceApiCallMetadata(BinanceApiLimitsKey.CoinFutures, priority),
            cancellation);
    }

    /// <summary>The USDT-M host the rebate lookup goes to; a run can point it at another server.</summary>
    public static string RebatesEndpoint { get; set; } = "https://fapi.binance.com";

    /// <summary>
    /// Unlike the other methods, this one builds a fresh USDT-M trading API on every limiter
    /// invocation, from the explicit key, secret and serializer settings plus RebatesEndpoint. The
    /// request is still charged to the CoinFutures key. RebatesEndpoint is read when the lambda
    /// runs, so a change made while the call waits in the limiter still takes effect.
    /// </summary>
    public Task<BinanceResponse<BinanceUserRebatesInfo>> GetUserRebatesInfoAsync(string brokerId, BinanceRequestPriority priority, CancellationToken cancellation)
    {
        return Limiter.ApiCall(
            () => this.CreateTradingApi<IBinanceUsdtMFuturesTradingApi>(Logger, Config.ApiKey, Config.SecretKey, RebatesEndpoint, Config.SerializerSettings)
                .GetUserRebatesInfoAsync(new BinanceUserRebatesInfoQueryParams
                {
                    ApiAgentCode = null,
                    BrokerId = brokerId,
                    Type = 2
                }, cancellation),
            new BinanceApiCallMetadata(BinanceApiLimitsKey.CoinFutures, priority),
            cancellation);
    }

    /// <summary>
    /// Both limiter calls are started before either is awaited, so the regular and algo open-order
    /// requests are queued together and each takes its own limiter slot.
    /// </summary>
    public async Task<BinanceResponse<BinanceOrder[]>> GetCurrentOpenOrdersAsync(string symbol, bool? isIsolated, BinanceRequestPriority priority, CancellationToken cancellation)
    {
        var request1 = Limiter.ApiCall(
           () => TradingApi.GetCurrentOpenOrdersAsync(new BinanceOpenOrdersQueryParams
           {
               Symbol = symbol,
               IsIsolated = isIsolated,
           }, cancellation),
           new BinanceApiCallMetadata(BinanceApiLimitsKey.CoinFutures, priority),
           cancellation);

        // The algo query gets only the symbol; isIsolated is passed to the regular query alone.
        var request2 = Limiter.ApiCall(
            () => TradingApi.GetCurrentOpenAlgoOrdersAsync(new BinanceOpenOrdersQueryParams
            {
                Symbol = symbol,
            }, cancellation),
            new BinanceApiCallMetadata(BinanceApiLimitsKey.CoinFutures, priority),
            cancellation);

        // Waits for both calls without blocking the calling thread. Cancellation or a fault in
        // either call ends the returned task before anything is combined.
        await Task.WhenAll(request1, request2).WaitAsync(cancellation);

        // Both tasks have already finished by this point, so these awaits only unwrap results,
        // regular orders first and algo orders second.
        return BinanceResponse<BinanceOrder[]>.Combine(await request1, await request2);
    }

    /// <summary>
    /// The same caller-owned query object is shared by both concurrent requests, so it must not be
    /// changed until the returned task completes.
    /// </summary>
    public async Task<BinanceResponse<BinanceOrder[]>> GetAllOrdersAsync(BinanceOrdersQueryParams queryParams, BinanceRequestPriority priority, CancellationToken cancellation)
    {
        var request1 = Limiter.ApiCall(
           () => TradingApi.GetAllOrdersAsync(queryParams, cancellation),
           new BinanceApiCallMetadata(BinanceApiLimitsKey.CoinFutures, priority),
           cancellation);

        var request2 = Limiter.ApiCall(
            () => TradingApi.GetAllAlgoOrdersAsync(queryParams, cancellation),
            new BinanceApiCallMetadata(BinanceApiLimitsKey.CoinFutures, priority),
            cancellation);

        // Same wait as the open-orders query: any cancellation or fault surfaces through the
        // returned task.
        await Task.WhenAll(request1, request2).WaitAsync(cancellation);

        return BinanceResponse<BinanceOrder[]>.Combine(await request1, await request2);
    }
    
    /// <summary>
    /// Conditional order types go to the algo endpoint and all others go to the regular one.
    /// OrderType is left as the caller set it.
    /// </summary>
    public Task<BinanceResponse<BinanceOrder>> NewOrderAsync(BinanceNewOrderQueryParams queryParams, BinanceRequestPriority priority, CancellationToken cancellation)
    {
        if (queryParams.OrderType.IsConditionalOrder())
        {
            // Changes the caller's object before the limiter call is made, so the change stays
            // even if the request is later cancelled or fails.
            queryParams.TransformToConditional();
            return Limiter.ApiCall(
                () => TradingApi.NewAlgoOrderAsync(queryParams, cancellation),
                new BinanceApiCallMetadata(BinanceApiLimitsKey.CoinFutures, priority),
                cancellation);
        }

        return Limiter.ApiCall(
            () => TradingApi.NewOrderAsync(queryParams, cancellation),
            new BinanceApiCallMetadata(BinanceApiLimitsKey.CoinFutures, priority),
            cancellation);
    }

    /// <summary>
    /// Routes a single-order lookup to the algo or regular endpoint, the same way NewOrderAsync
    /// routes new orders.
    /// </summary>
    public Task<BinanceResponse<BinanceOrder>> QueryOrder(BinanceOrderQueryParams queryParams, BinanceRequestPriority priority, CancellationToken cancellation)
    {
        // The routing decision must be taken before the next line clears OrderType. Reading it
        // afterwards would lose the caller's order type.
        var isConditional = queryParams.OrderType.IsConditionalOrder();
        // Clears the caller's object, so a reused query object no longer has its order type when
        // it is passed in again.
        queryParams.OrderType = null;

        if (isConditional)
        {
            queryParams.TransformToConditional();
            return Limiter.ApiCall(
                () => TradingApi.QueryAlgoOrderAsync(queryParams, cancellation),
                new BinanceApiCallMetadata(BinanceApiLimitsKey.CoinFutures, priority),
                cancellation);
        }

        return Limiter.ApiCall(
            () => TradingApi.QueryOrderAsync(queryParams, cancellation),
            new BinanceApiCallMetadata(BinanceApiLimitsKey.CoinFutures, priority),
            cancellation);
    }

    /// <summary>
    /// Has the same read-then-clear order as QueryOrder, so a cancel is routed by the order type
    /// the caller supplied and the type is dropped before the request is built.
    /// </summary>
    public Task<BinanceResponse<BinanceOrder>> CancelOrderAsync(BinanceCancelOrderQueryParams queryParams, BinanceRequestPriority priority, CancellationToken cancellation)
    {
        var isConditional = queryParams.OrderType.IsConditionalOrder();
        queryParams.OrderType = null;

        if (isConditional)
        {
            queryParams.TransformToConditional();
            return Limiter.ApiCall(
                () => TradingApi.CancelAlgoOrderAsync(queryParams, cancellation),
                new BinanceApiCallMetadata(BinanceApiLimitsKey.CoinFutures, priority),
                cancellation);
        }

        return Limiter.ApiCall(
            () => TradingApi.CancelOrderAsync(queryParams, cancellation),
            new BinanceApiCallMetadata(BinanceApiLimitsKey.CoinFutures, priority),
            cancellation);
    }

    /// <summary>
    /// Cancels the listed order ids on the regular endpoint only. No algo request is made here.
    /// </summary>
    public Task<BinanceResponse<BinanceCancelAllOrdersResult>> CancelOrdersAsync(string symbol, long[] orderIdArray, BinanceRequestPriority priority, CancellationToken cancellation)
    {
        return Limiter.ApiCall(
            () => TradingApi.CancelOrdersAsync(new BinanceCancelOrdersQueryParams(symbol, orderIdArray), cancellation),
           new BinanceApiCallMetadata(BinanceApiLimitsKey.CoinFutures, priority),
           cancellation);
    }

    /// <summary>
    /// Cancels on both endpoints at once. Each lambda builds its own query object with a null
    /// second constructor argument and the caller's isIsolated value.
    /// </summary>
    public async Task<BinanceResponse<BinanceCancelAllOrdersResult>> CancelAllOrdersAsync(string symbol, bool? isIsolated, BinanceRequestPriority priority, CancellationToken cancellation)
    {
        var request1 = Limiter.ApiCall(
           () => TradingApi.CancelAllOrdersAsync(new BinanceCancelAllOrdersOnSymbolQueryParams(symbol, null) { IsIsolated = isIsolated }, cancellation),
           new BinanceApiCallMetadata(BinanceApiLimitsKey.CoinFutures, priority),
           cancellation);

        var request2 = Limiter.ApiCall(
            () => TradingApi.CancelAllAlgoOrdersAsync(new BinanceCancelAllOrdersOnSymbolQueryParams(symbol, null) { IsIsolated = isIsolated }, cancellation),
           new BinanceApiCallMetadata(BinanceApiLimitsKey.CoinFutures, priority),
           cancellation);

        // If either cancel-all request faults or the token is cancelled, the merge below never
        // runs, even if the other request has already finished on the server.
        await Task.WhenAll(request1, request2).WaitAsync(cancellation);

        // The two results are merged through the cancel-all result response type.
        return BinanceResponse<BinanceCancelAllOrdersResult>.Combine(await request1, await request2);
    }

    /// <summary>
    /// Passes the caller's query object straight through to the regular trades endpoint.
    /// </summary>
    public Task<BinanceResponse<BinanceAccountTrade[]>> GetAccountTradesAsync(BinanceAccountTradesQueryParams queryParams, BinanceRequestPriority priority, CancellationToken cancellation)
    {
        return Limiter.ApiCall(
            () => TradingApi.GetAccountTradesAsync(queryParams, cancellation),
            new BinanceApiCallMetadata(BinanceApiLimitsKey.CoinFutures, priority),
            cancellation);
    }

    /// <summary>
    /// Batch Order Place (TRADE)
    /// </summary>
    public Task<BinanceResponse<BinanceOrder[]>> PlaceMultipleOrdersAsync(BinanceNewOrderQueryParams[] queryParams, BinanceRequestPriority priority, CancellationToken cancellation)
    {
        // Copies the configured serializer settings so that the converter added next affects only
        // this batch and not the shared Config.
        var jsonSettings = new JsonSerializerSettings(Config.SerializerSettings);
        // Applies only to the batch serialization below, not to how the request or response is
        // otherwise handled.
        jsonSettings.Converters.Add(new BinanceToStringConverter());

        // The batch is serialized to one JSON string before the limiter is called, so a
        // serialization exception is thrown by this method directly rather than through the
        // returned task.
        return Limiter.ApiCall(
            () => TradingApi.PlaceMultipleOrdersAsync(new BinancePlaceMultipleOrdersQueryParams()
            {
                BatchOrders = JsonConvert.SerializeObject(queryParams, jsonSettings)
            }, cancellation),
            new BinanceApiCallMetadata(BinanceApiLimitsKey.CoinFutures, priority),
            cancellation);
    }

    /// <summary>
    /// Returns the account's position list; the query object carries no filters.
    /// </summary>
    public Task<BinanceResponse<BinancePosition[]>> GetPositionsAsync(BinanceRequestPriority priority, CancellationToken cancellation)
    {
        return Limiter.ApiCall(
            () => TradingApi.GetPositionsAsync(new BinanceQueryParams(), cancellation),
            new BinanceApiCallMetadata(BinanceApiLimitsKey.CoinFutures, priority),
            cancellation);
    }

    public Task<BinanceResponse<BinanceLeverageInfo[]>> GetLeverageInfoAsync(BinanceRequestPriority priority, CancellationToken cancellation)
    {
        return Limiter.ApiCall(
            () => TradingApi.GetLeverageInfoAsync(new BinanceQueryParams(), cancellation),
            new BinanceApiCallMetadata(BinanceApiLimitsKey.CoinFutures, priority),
            cancellation);
    }

    public Task<BinanceResponse<BinancePositionMode>> GetPositionModeAsync(BinanceRequestPriority priority, CancellationToken cancellation)
    {
        return Limiter.ApiCall(
            () => TradingApi.GetPositionModeAsync(new BinanceQueryParams(), cancellation),
            new BinanceApiCallMetadata(BinanceApiLimitsKey.CoinFutures, priority),
            cancellation);
    }

    /// <summary>
    /// The chosen mode is wrapped in its own query type and is sent only when the limiter runs the
    /// lambda.
    /// </summary>
    public Task<BinanceResponse<BinanceResult>> ChangePositionModeAsync(bool isDualSidePosition, BinanceRequestPriority priority, CancellationToken cancellation)
    {
        return Limiter.ApiCall(
            () => TradingApi.ChangePositionModeAsync(new BinanceChangePositionModeQueryParams(isDualSidePosition), cancellation),
            new BinanceApiCallMetadata(BinanceApiLimitsKey.CoinFutures, priority),
            cancellation);
    }

    /// <summary>
    /// The caller's query object goes through unchanged to the income-history call.
    /// </summary>
    public Task<BinanceResponse<BinanceIncome[]>> GetIncomeHistoryAsync(BinanceIncomeHistoryQueryParams queryParams, BinanceRequestPriority priority, CancellationToken cancellation)
    {
        return Limiter.ApiCall(
            () => TradingApi.GetIncomeHistory(queryParams, cancellation),
            new BinanceApiCallMetadata(BinanceApiLimitsKey.CoinFutures, priority),
            cancellation);
    }

    /// <summary>
    /// The leverage value is sent as given; this method does no range check.
    /// </summary>
    public Task<BinanceResponse<BinanceLeverage>> ChangeLeverageAsync(string symbol, int leverage, BinanceRequestPriority priority, CancellationToken cancellation)
    {
        return Limiter.ApiCall(
            () => TradingApi.ChangeLeverageAsync(new BinanceChangeLeverageQueryParams
            {
                Symbol = symbol,
                Leverage = leverage,
            }, cancellation),
            new BinanceApiCallMetadata(BinanceApiLimitsKey.CoinFutures, priority),
            cancellation);
    }

    /// <summary>
    /// marginType is upper-cased inside the lambda, so a null value throws only when the limiter
    /// runs the call and surfaces through the returned task. For example, "isolated" is sent as
    /// "ISOLATED".
    /// </summary>
    public Task<BinanceResponse<BinanceResult>> ChangeMarginTypeAsync(string symbol, string marginType, BinanceRequestPriority priority, CancellationToken cancellation)
    {
        return Limiter.ApiCall(
            () => TradingApi.ChangeMarginTypeAsync(new BinanceChangeMarginTypeQueryParams()
            {
                Symbol = symbol,
                MarginType = marginType.ToUpperInvariant()
            }, cancellation),
            new BinanceApiCallMetadata(BinanceApiLimitsKey.CoinFutures, priority),
            cancellation);
    }
}
