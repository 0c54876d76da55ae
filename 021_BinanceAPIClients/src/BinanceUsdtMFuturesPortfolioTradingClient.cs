/*
 * Implements trading, futures and symbol-configuration operations for USDT-margined futures on a
 * portfolio-margin API, sending each implemented request through the shared limiter under the
 * PortfolioMargin limits key with the caller's priority. Each method builds a query-params object
 * and wraps the API call in a lambda for Limiter.ApiCall, which runs it and returns a
 * BinanceResponse. Account information, open orders, all orders and cancel-all each start two
 * limiter calls at once (a regular Um call and a second call), await both, then merge or choose
 * between the responses. Single-order methods pick the regular or Algo endpoint by whether the
 * order type is conditional, converting the params with TransformToConditional first. The API
 * proxy is created lazily on first use and then reused.
 */
using System;
using System.Threading;
using System.Threading.Tasks;
using BinanceAPI.Clients.Abstractions;
using BinanceAPI.Clients.Business;
using BinanceAPI.Clients.Extensions;
using BinanceAPI.Clients.Models;
using BinanceAPI.Clients.Models.ApiLimits;
using BinanceAPI.Extensions;
using BinanceAPI.Models.Trading;
using BinanceAPI.QueryParams;
using Refit;
using StreamConnectionManager.Abstractions;

namespace BinanceAPI.Clients;

/// <summary>
/// The primary constructor hands config, limiter and logger to BinanceClient; the Config, Limiter
/// and Logger members used below are inherited from it.
/// </summary>
public class BinanceUsdtMFuturesPortfolioTradingClient(
    BinanceClientConfig config,
    BinanceApiLimiter apiLimiter,
    IDebugLogger? logger)
    : BinanceClient(config, apiLimiter, logger), IBinanceTradingClient, IBinanceFuturesTradingClient, IBinanceSymbolConfigurationClient
{
    #region private properties
        
    /// <summary>
    /// Stays null until PortfolioApi is first read.
    /// </summary>
    private IBinancePortfolioMarginApi? _portfolioApi;
        
    /// <summary>
    /// The ??= builds the proxy through CreateTradingApi with the inherited Config and Logger on
    /// first access and returns the cached instance after that.
    /// </summary>
    private IBinancePortfolioMarginApi PortfolioApi => _portfolioApi ??= this.CreateTradingApi<IBinancePortfolioMarginApi>(Config, Logger);
        
    #endregion
        
    #region IBinanceTradingClient implementation
        
    /// <summary>
    /// The API call is wrapped in a lambda rather than invoked here, so the limiter decides when
    /// the request actually goes out.
    /// </summary>
    public Task<BinanceResponse<BinanceListenKey>> CreateListenKeyAsync(
        BinanceRequestPriority priority,
        CancellationToken cancellation)
    {
        return Limiter.ApiCall<BinanceListenKey>(
            () => PortfolioApi.CreateListenKeyAsync(cancellation),
            new BinanceApiCallMetadata(BinanceApiLimitsKey.PortfolioMargin, priority),
            cancellation);
    }

    /// <summary>
    /// Uses the same PortfolioMargin key as key creation, so keep-alive pings count against the
    /// same limits as every other call in this client.
    /// </summary>
    public Task<BinanceResponse<object>> PingListenKeyAsync(
        string listenKey,
        BinanceRequestPriority priority,
        CancellationToken cancellation)
    {
        return Limiter.ApiCall<object>(
            () => PortfolioApi.PingListenKeyAsync(listenKey, cancellation),
            new BinanceApiCallMetadata(BinanceApiLimitsKey.PortfolioMargin, priority),
            cancellation);
    }

    /// <summary>
    /// Content is typed as object because no response body is used by callers of close or ping.
    /// </summary>
    public Task<BinanceResponse<object>> CloseListenKeyAsync(
        string listenKey,
        BinanceRequestPriority priority,
        CancellationToken cancellation)
    {
        return Limiter.ApiCall<object>(
            () => PortfolioApi.CloseListenKeyAsync(listenKey, cancellation),
            new BinanceApiCallMetadata(BinanceApiLimitsKey.PortfolioMargin, priority),
            cancellation);
    }
        
    /// <summary>
    /// Builds account information from two requests: balances come from GetBalancesAsync and are
    /// copied onto the account-information content before it is returned.
    /// </summary>
    public async Task<BinanceResponse<BinanceAccountInformation>> GetAccountInformationAsync(
        BinanceRequestPriority priority,
        CancellationToken cancellation)
    {
        // One metadata instance serves both calls, so both are charged to the same key at the same
        // priority.
        var metadata = new BinanceApiCallMetadata(BinanceApiLimitsKey.PortfolioMargin, priority);
            
        var task1 = Limiter.ApiCall<BinanceAccountBalance[]>(
            () => PortfolioApi.GetBalancesAsync(new BinanceQueryParams(), cancellation),
            metadata,
            cancellation);

        var task2 = Limiter.ApiCall<BinanceAccountInformation>(
            () => PortfolioApi.GetAccountInformationAsync(new BinanceQueryParams(), cancellation),
            metadata,
            cancellation);

        // Both calls are already queued on the limiter, so they run concurrently; this waits
        // asynchronously until both finish and throws if the token is cancelled.
        await Task.WhenAll(task1, task2).WaitAsync(cancellation);

        // Reading Result does not block here because WhenAll has already completed both tasks.
        var response1 = task1.Result;

        // A balance failure wins over everything else: a new response carrying only that error is
        // returned, and any account data from the second call is dropped.
        if (response1.Error != null)
        {
            return new BinanceResponse<BinanceAccountInformation> { Error = response1.Error };
        }
            
        var response2 = task2.Result;

        // If account information failed or came back without content, it is returned unchanged,
        // since there is no object to attach balances to.
        if (response2.Error != null || response2.Content == null)
        {
            return await task2;
        }

        // When balances succeeded but have null content, Balances keeps whatever the account call
        // delivered.
        if (response1.Content != null)
        {
            response2.Content.Balances = response1.Content;
        }

        // Returns the same response instance that was mutated above, now holding the balances.
        return await task2;
    }
        
    /// <summary>
    /// Passes the broker id through and fixes Type at 1 for every call made by this method.
    /// </summary>
    public Task<BinanceResponse<BinanceUserRebatesInfo>> GetUserRebatesInfoAsync(
        string brokerId,
        BinanceRequestPriority priority,
        CancellationToken cancellation)
    {
        return Limiter.ApiCall<BinanceUserRebatesInfo>(
            () => PortfolioApi.GetUserRebatesInfoAsync(
                new BinanceUserRebatesInfoQueryParams {BrokerId = brokerId, Type = 1},
                cancellation),
            new BinanceApiCallMetadata(BinanceApiLimitsKey.PortfolioMargin, priority),
            cancellation);
    }

    /// <summary>
    /// Open orders are gathered from two endpoints, regular UM orders and UM algo orders, then
    /// merged into one array response.
    /// </summary>
    public async Task<BinanceResponse<BinanceOrder[]>> GetCurrentOpenOrdersAsync(
        string? symbol,
        bool? isIsolated,
        BinanceRequestPriority priority, 
        CancellationToken cancellation)
    {
        var metadata = new BinanceApiCallMetadata(BinanceApiLimitsKey.PortfolioMargin, priority);
            
        var task1 = Limiter.ApiCall<BinanceOrder[]>(
            () => PortfolioApi.GetCurrentUmOpenOrdersAsync(
                new BinanceOpenOrdersQueryParams {Symbol = symbol, IsIsolated = isIsolated},
                cancellation),
            metadata,
            cancellation);
            
        // isIsolated is sent only with the regular request; the algo query carries just the
        // symbol.
        var task2 = Limiter.ApiCall<BinanceOrder[]>(
            () => PortfolioApi.GetCurrentUmOpenAlgoOrdersAsync(
                new BinanceOpenOrdersQueryParams {Symbol = symbol},
                cancellation),
            metadata,
            cancellation);

        await Task.WhenAll(task1, task2).WaitAsync(cancellation);
            
        // Both responses are handed to Combine in regular-then-algo order.
        return BinanceResponse<BinanceOrder[]>.Combine(await task1, await task2);
    }

    /// <summary>
    /// The same queryParams instance is passed to both endpoints, so both requests see identical
    /// filters.
    /// </summary>
    public async Task<BinanceResponse<BinanceOrder[]>> GetAllOrdersAsync(BinanceOrdersQueryParams queryParams,
        BinanceRequestPriority priority,
        CancellationToken cancellation)
    {
        var metadata = new BinanceApiCallMetadata(BinanceApiLimitsKey.PortfolioMargin, priority);
            
        var task1 = Limiter.ApiCall<BinanceOrder[]>(
            () => PortfolioApi.GetAllUmOrdersAsync(queryParams, cancellation),
            metadata,
            cancellation);
            
        var task2 = Limiter.ApiCall<BinanceOrder[]>(
            () => PortfolioApi.GetAllUmAlgoOrdersAsync(queryParams, cancellation),
            metadata,
            cancellation);

        await Task.WhenAll(task1, task2).WaitAsync(cancellation);
            
        return BinanceResponse<BinanceOrder[]>.Combine(await task1, await task2);
    }

    /// <summary>
    /// Non-conditional order types go to NewUmOrderAsync with the params as given; conditional
    /// types are converted and sent to the algo endpoint.
    /// </summary>
    public Task<BinanceResponse<BinanceOrder>> NewOrderAsync(BinanceNewOrderQueryParams queryParams,
        BinanceRequestPriority priority,
        CancellationToken cancellation)
    {
        var metadata = new BinanceApiCallMetadata(BinanceApiLimitsKey.PortfolioMargin, priority);
            
        if (!queryParams.OrderType.IsConditionalOrder())
        {
            return Limiter.ApiCall<BinanceOrder>(
                () => PortfolioApi.NewUmOrderAsync(queryParams, cancellation),
                metadata, 
                cancellation);
        }
            
        // The conversion runs before ApiCall is invoked, so the lambda, which captures queryParams
        // and may run later, always sees the converted params.
        queryParams.TransformToConditional();

        return Limiter.ApiCall<BinanceOrder>(
            () => PortfolioApi.NewUmAlgoOrderAsync(queryParams, cancellation),
            metadata,
            cancellation);
    }

    public Task<BinanceResponse<BinanceOrder>> QueryOrder(
        BinanceOrderQueryParams queryParams,
        BinanceRequestPriority priority, 
        CancellationToken cancellation)
    {
        var metadata = new BinanceApiCallMetadata(BinanceApiLimitsKey.PortfolioMargin, priority);

        // Order matters: the routing decision is read from OrderType before it is cleared on the
        // next line; checking afterwards would see null.
        var isConditionalOrder = queryParams.OrderType.IsConditionalOrder();
        // OrderType is cleared on both branches once the route is chosen.
        queryParams.OrderType = null;
            
        if (!isConditionalOrder)
        {
            return Limiter.ApiCall<BinanceOrder>(
                () => PortfolioApi.QueryUmOrderAsync(queryParams, cancellation),
                metadata,
                cancellation);
        }
            
        // Converts the params only on the conditional branch, just before the algo query is built.
        queryParams.TransformToConditional();

        return Limiter.ApiCall<BinanceOrder>(
            () => PortfolioApi.QueryUmAlgoOrderAsync(queryParams, cancellation),
            metadata,
            cancellation);
    }

    public Task<BinanceResponse<BinanceOrder>> CancelOrderAsync(BinanceCancelOrderQueryParams queryParams,
        BinanceRequestPriority priority,
        CancellationToken cancellation)
    {
        var metadata = new BinanceApiCallMetadata(BinanceApiLimitsKey.PortfolioMargin, priority);
            
        // Same routing as QueryOrder: the conditional check must come before OrderType is cleared.
        var isConditionalOrder = queryParams.OrderType.IsConditionalOrder();
        queryParams.OrderType = null;

        if (!isConditionalOrder)
        {
            return Limiter.ApiCall<BinanceOrder>(
                () => PortfolioApi.CancelUmOrderAsync(queryParams, cancellation),
                metadata,
                cancellation);
        }
            
        // The conversion happens before the limiter call is created, so the deferred lambda sends
        // the converted params.
        queryParams.TransformToConditional();

        return Limiter.ApiCall<BinanceOrder>(
            () => PortfolioApi.CancelUmAlgoOrderAsync(queryParams, cancellation),
            metadata,
            cancellation);
    }

    /// <summary>
    /// Cancels regular and algo orders on the symbol together; a regular-call error is returned
    /// first, then an algo-call error, and if both succeed the regular result is returned and the
    /// algo content is dropped.
    /// </summary>
    public async Task<BinanceResponse<BinanceCancelAllOrdersResult>> CancelAllOrdersAsync(
        string symbol,
        bool? isIsolated,
        BinanceRequestPriority priority,
        CancellationToken cancellation)
    {    
        var metadata = new BinanceApiCallMetadata(BinanceApiLimitsKey.PortfolioMargin, priority);
            
        // isIsolated is applied only to the regular cancel request.
        var task1 = Limiter.ApiCall<BinanceCancelAllOrdersResult>(
            () => PortfolioApi.CancelAllUmOrdersAsync(
                new BinanceCancelAllOrdersOnSymbolQueryParams(symbol) { IsIsolated = isIsolated },
                cancellation),
            metadata,
            cancellation);
            
        var task2 = Limiter.ApiCall<BinanceCancelAllOrdersResult>(
            () => PortfolioApi.CancelAllUmAlgoOrdersAsync(
                new BinanceCancelAllOrdersOnSymbolQueryParams(symbol),
                cancellation),
            metadata,
            cancellation);

        // If either limiter call throws instead of returning an error response, WhenAll rethrows
        // and no result is chosen.
        await Task.WhenAll(task1, task2).WaitAsync(cancellation);
            
        if (task1.Result.Error != null)
        {
            return await task1;
        }

        if (task2.Result.Error != null)
        {
            return await task2;
        }

        return await task1;
    }

    /// <summary>
    /// Forwards the caller's params unchanged to the UM trades endpoint.
    /// </summary>
    public Task<BinanceResponse<BinanceAccountTrade[]>> GetAccountTradesAsync(
        BinanceAccountTradesQueryParams queryParams,
        BinanceRequestPriority priority,
        CancellationToken cancellation)
    {
        return Limiter.ApiCall<BinanceAccountTrade[]>(
            () => PortfolioApi.GetUmAccountTradesAsync(queryParams, cancellation),
            new BinanceApiCallMetadata(BinanceApiLimitsKey.PortfolioMargin, priority),
            cancellation);
    }

    /// <summary>
    /// An empty BinanceQueryParams is sent, so the positions are not filtered by symbol here.
    /// </summary>
    public Task<BinanceResponse<BinancePosition[]>> GetPositionsAsync(
        BinanceRequestPriority priority,
        CancellationToken cancellation)
    {
        return Limiter.ApiCall<BinancePosition[]>(
            () => PortfolioApi.GetUmPositionsAsync(new BinanceQueryParams(), cancellation),
            new BinanceApiCallMetadata(BinanceApiLimitsKey.PortfolioMargin, priority),
            cancellation);
    }
        
    /// <summary>
    /// Sends empty params, so no symbol filter is applied to the leverage info.
    /// </summary>
    public Task<BinanceResponse<BinanceLeverageInfo[]>> GetLeverageInfoAsync(
        BinanceRequestPriority priority,
        CancellationToken cancellation)
    {
        return Limiter.ApiCall<BinanceLeverageInfo[]>(
            () => PortfolioApi.GetUmLeverageInfoAsync(new BinanceQueryParams(), cancellation),
            new BinanceApiCallMetadata(BinanceApiLimitsKey.PortfolioMargin, priority),
            cancellation);
    }

    /// <summary>
    /// Reads the current position mode with empty params.
    /// </summary>
    public Task<BinanceResponse<BinancePositionMode>> GetPositionModeAsync(
        BinanceRequestPriority priority,
        CancellationToken cancellation)
    {
        return Limiter.ApiCall<BinancePositionMode>(
            () => PortfolioApi.GetUmPositionModeAsync(new BinanceQueryParams(), cancellation),
            new BinanceApiCallMetadata(BinanceApiLimitsKey.PortfolioMargin, priority),
            cancellation);
    }

    /// <summary>
    /// The flag is wrapped in BinanceChangePositionModeQueryParams through its constructor.
    /// </summary>
    public Task<BinanceResponse<BinanceResult>> ChangePositionModeAsync(
        bool isDualSidePosition, 
        BinanceRequestPriority priority,
        CancellationToken cancellation)
    {
        return Limiter.ApiCall<BinanceResult>(
            () => PortfolioApi.ChangeUmPositionModeAsync(
                new BinanceChangePositionModeQueryParams(isDualSidePosition), 
                cancellation),
            new BinanceApiCallMetadata(BinanceApiLimitsKey.PortfolioMargin, priority),
            cancellation);
    }

    /// <summary>
    /// The caller's params go unchanged to the UM income history endpoint.
    /// </summary>
    public Task<BinanceResponse<BinanceIncome[]>> GetIncomeHistoryAsync(
        BinanceIncomeHistoryQueryParams queryParams, 
        BinanceRequestPriority priority, 
        CancellationToken cancellation)
    {
        return Limiter.ApiCall<BinanceIncome[]>(
            () => PortfolioApi.GetUmIncomeHistory(queryParams, cancellation),
            new BinanceApiCallMetadata(BinanceApiLimitsKey.PortfolioMargin, priority),
            cancellation);
    }

    /// <summary>
    /// Symbol and leverage are copied into a new params object for each call.
    /// </summary>
    public Task<BinanceResponse<BinanceLeverage>> ChangeLeverageAsync(
        string symbol,
        int leverage,
        BinanceRequestPriority priority, 
        CancellationToken cancellation)
    {
        return Limiter.ApiCall<BinanceLeverage>(
            () => PortfolioApi.ChangeUmLeverageAsync(
                new BinanceChangeLeverageQueryParams { Symbol = symbol, Leverage = leverage }, 
                cancellation),
            new BinanceApiCallMetadata(BinanceApiLimitsKey.PortfolioMargin, priority),
            cancellation);
    }

    /// <summary>
    /// Batch cancel by id list is not provided by this client: it throws NotSupportedException
    /// before any limiter call is made.
    /// </summary>
    public Task<BinanceResponse<BinanceCancelAllOrdersResult>> CancelOrdersAsync(
        string symbol, 
        long[] orderIdArray, 
        BinanceRequestPriority priority, 
        CancellationToken cancellation)
    {
        throw new NotSupportedException();
    }
        
    #endregion

    #region IBinanceSymbolConfigurationClient implementation
        
    /// <summary>
    /// A null symbol is passed through in the params unchanged.
    /// </summary>
    public Task<BinanceResponse<BinanceSymbolConfiguration[]>> GetSymbolsConfigurationAsync(
        string? symbol,
        BinanceRequestPriority priority,
        CancellationToken cancellation)
    {
        return Limiter.ApiCall<BinanceSymbolConfiguration[]>(
            () => PortfolioApi.GetUmSymbolsConfigurationAsync(
                new BinanceSymbolConfigurationQueryParams{ Symbol = symbol },
                cancellation),
            new BinanceApiCallMetadata(BinanceApiLimitsKey.PortfolioMargin, priority),
            cancellation);
    }
        
    #endregion
}
