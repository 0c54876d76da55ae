/*
 * Sends coin-margined futures trading requests for a portfolio margin account through an API proxy
 * that is created on first use, and each request goes through the shared limiter under the
 * PortfolioMargin limits key with the caller's priority. Some reads have to cover both plain and
 * conditional orders. These start two requests at once and merge the results into one response.
 * Order queries, cancels and new orders instead pick one endpoint by order type, and they rewrite
 * the caller's query parameters in place before sending. Account information is built from a
 * balances request and an account request.
 */
using OrderType = BinanceAPI.Models.Constants.BinanceOrderType;
using BinanceAPI.Clients.Abstractions;
using BinanceAPI.Clients.Business;
using BinanceAPI.Clients.Extensions;
using BinanceAPI.Clients.Models;
using BinanceAPI.Clients.Models.ApiLimits;
using BinanceAPI.Extensions;
using BinanceAPI.Models.Trading;
using BinanceAPI.Models.Trading.Enums;
using BinanceAPI.QueryParams;
using Refit;

namespace BinanceAPI.Clients;

/// <summary>
/// Implements both the general and the futures trading interfaces, and every member talks to
/// coin-margined endpoints of the portfolio margin API.
/// </summary>
public class BinanceCoinMFuturesPortfolioTradingClient : BinanceClient, IBinanceTradingClient, IBinanceFuturesTradingClient
{
    /// <summary>
    /// Null until PortfolioApi is first read. After that the same instance is reused for every
    /// call.
    /// </summary>
    private IBinancePortfolioMarginApi? _portfolioApi;
    /// <summary>
    /// Built from the base class Config and Logger, so the constructor does no API setup.
    /// </summary>
    private IBinancePortfolioMarginApi PortfolioApi => _portfolioApi ?? (_portfolioApi = this.CreateTradingApi<IBinancePortfolioMarginApi>(Config, Logger));

    public BinanceCoinMFuturesPortfolioTradingClient(BinanceClientConfig config, BinanceApiLimiter apiLimiter, StreamConnectionManager.Abstractions.IDebugLogger logger) : base(config, apiLimiter, logger)
    { }

    public Task<BinanceResponse<BinanceListenKey>> CreateListenKeyAsync(BinanceRequestPriority priority, CancellationToken cancellation)
    {
        // Listen-key calls use the same limits key as every other call in this class, so they
        // share one limiter budget and differ only by priority.
        return Limiter.ApiCall(() => PortfolioApi.CreateListenKeyAsync(cancellation), new(BinanceApiLimitsKey.PortfolioMargin, priority), cancellation);
    }

    public Task<BinanceResponse<object>> PingListenKeyAsync(string listenKey, BinanceRequestPriority priority, CancellationToken cancellation)
    {
        return Limiter.ApiCall<object>(() => PortfolioApi.PingListenKeyAsync(listenKey, cancellation), new(BinanceApiLimitsKey.PortfolioMargin, priority), cancellation);
    }

    public Task<BinanceResponse<object>> CloseListenKeyAsync(string listenKey, BinanceRequestPriority priority, CancellationToken cancellation)
    {
        return Limiter.ApiCall<object>(() => PortfolioApi.CloseListenKeyAsync(listenKey, cancellation), new(BinanceApiLimitsKey.PortfolioMargin, priority), cancellation);
    }

    public async Task<BinanceResponse<BinanceAccountInformation>> GetAccountInformationAsync(BinanceRequestPriority priority, CancellationToken cancellation)
    {
        // One metadata instance serves both requests, so both count against the PortfolioMargin
        // key at the caller's priority.
        var metadata = new BinanceApiCallMetadata(BinanceApiLimitsKey.PortfolioMargin, priority);

        // Both tasks are started before either is awaited, so the two requests run at the same
        // time. Here new() sends default query parameters.
        var balanceTask = Limiter.ApiCall(() => PortfolioApi.GetBalancesAsync(new(), cancellation), metadata, cancellation);
        var accountInfoTask = Limiter.ApiCall(() => PortfolioApi.GetAccountInformationAsync(new(), cancellation), metadata, cancellation);

        // Both calls run at the same time, and this waits for both without blocking the calling
        // thread. Cancellation ends the returned task instead of coming back as a response error.
        await Task.WhenAll(balanceTask, accountInfoTask).WaitAsync(cancellation);
        // Both tasks have finished at this point, so Result returns without waiting.
        var balanceResponse = balanceTask.Result;
        // A balance error takes precedence. If both requests fail, only the balance error is
        // returned and the account error is dropped.
        if (balanceResponse.Error is not null)
        {
            return new()
            {
                Error = balanceResponse.Error
            };
        }
        // An account error or missing content is returned as it is, and any balance content
        // fetched is then discarded.
        var response = accountInfoTask.Result;
        if (response.Error is not null || response.Content is null)
            return response;
        // The balances are written onto the account response object, so the response returned
        // below carries the merged result. A balance response with no error and no content leaves the
        // account balances as they were.
        if (balanceResponse.Content is not null)
            response.Content.Balances = balanceResponse.Content;
        return response;
    }

    public Task<BinanceResponse<BinanceUserRebatesInfo>> GetUserRebatesInfoAsync(string brokerId, BinanceRequestPriority priority, CancellationToken cancellation)
    {
        // The apply type is always Trading and no agent code is sent, so only the broker id varies
        // between calls.
        return Limiter.ApiCall(() => PortfolioApi.GetUserRebatesInfoAsync(new()
        {
            ApiAgentCode = null,
            BrokerId = brokerId,
            Type = UserRebatesInfoApplyType.Trading
        }, cancellation), new(BinanceApiLimitsKey.PortfolioMargin, priority), cancellation);
    }

    public async Task<BinanceResponse<BinanceOrder[]>> GetCurrentOpenOrdersAsync(string? symbol, bool? isIsolated, BinanceRequestPriority priority, CancellationToken cancellation)
    {
        var metadata = new BinanceApiCallMetadata(BinanceApiLimitsKey.PortfolioMargin, priority);

        // Plain and conditional open orders come from separate endpoints. Both get the same symbol
        // and isolated filter, and a null symbol is passed through as null.
        var openOrdersTask = Limiter.ApiCall(() => PortfolioApi.GetCurrentCmOpenOrdersAsync(new()
        {
            Symbol = symbol,
            IsIsolated = isIsolated
        }, cancellation), metadata, cancellation);
        var openConditionalOrdersTask = Limiter.ApiCall(() => PortfolioApi.GetCurrentCmConditionalOpenOrdersAsync(new()
        {
            Symbol = symbol,
            IsIsolated = isIsolated
        }, cancellation), metadata, cancellation);

        await Task.WhenAll(openOrdersTask, openConditionalOrdersTask).WaitAsync(cancellation);
        // Combine decides how the two order arrays and any errors become one response.
        return BinanceResponse<BinanceOrder[]>.Combine(await openOrdersTask, await openConditionalOrdersTask);
    }

    public async Task<BinanceResponse<BinanceOrder[]>> GetAllOrdersAsync(BinanceOrdersQueryParams queryParams, BinanceRequestPriority priority, CancellationToken cancellation)
    {
        var metadata = new BinanceApiCallMetadata(BinanceApiLimitsKey.PortfolioMargin, priority);

        // The same query parameter object goes to both concurrent requests, and neither call
        // changes it here.
        var ordersTask = Limiter.ApiCall(() => PortfolioApi.GetAllCmOrdersAsync(queryParams, cancellation), metadata, cancellation);
        var conditionalOrdersTask = Limiter.ApiCall(() => PortfolioApi.GetAllCmConditionalOrdersAsync(queryParams, cancellation), metadata, cancellation);

        await Task.WhenAll(ordersTask, conditionalOrdersTask).WaitAsync(cancellation);
        return BinanceResponse<BinanceOrder[]>.Combine(await ordersTask, await conditionalOrdersTask);
    }

    public Task<BinanceResponse<BinanceOrder>> NewOrderAsync(BinanceNewOrderQueryParams queryParams, BinanceRequestPriority priority, CancellationToken cancellation)
    {
        var metadata = new BinanceApiCallMetadata(BinanceApiLimitsKey.PortfolioMargin, priority);
        // The string is compared with enum member names and the match is case-sensitive. "MARKET"
        // and "LIMIT" go to the plain endpoint. Anything else, including "limit" in lower case or
        // null, goes to the conditional endpoint.
        switch (queryParams.OrderType)
        {
            case nameof(OrderType.MARKET):
            case nameof(OrderType.LIMIT):
                return Limiter.ApiCall(() => PortfolioApi.NewCmOrderAsync(queryParams, cancellation), metadata, cancellation);
            default:
                // Runs on the caller's own object before the request is built, so a caller that
                // reuses the parameters afterwards sees the changed values.
                queryParams.TransformToCmConditional();
                return Limiter.ApiCall(() => PortfolioApi.NewCmConditionalOrderAsync(queryParams, cancellation), metadata, cancellation);
        }
    }

    public Task<BinanceResponse<BinanceOrder>> QueryOrder(BinanceOrderQueryParams queryParams, BinanceRequestPriority priority, CancellationToken cancellation)
    {
        var metadata = new BinanceApiCallMetadata(BinanceApiLimitsKey.PortfolioMargin, priority);
        // The type is copied to a local because the next line clears it on the caller's object. A
        // null type then drops out of the query, and the object stays changed after the call.
        var orderType = queryParams.OrderType;

        queryParams.OrderType = null;
        switch (orderType)
        {
            case nameof(OrderType.MARKET):
            case nameof(OrderType.LIMIT):
                return Limiter.ApiCall(() => PortfolioApi.QueryCmOrderAsync(queryParams, cancellation), metadata, cancellation);
            default:
                // Conditional orders are looked up by strategy id, so the caller's order id is
                // moved across. For example, OrderId 42 becomes StrategyId 42 and OrderId becomes
                // null.
                queryParams.StrategyId = queryParams.OrderId;
                queryParams.OrderId = null;
                return Limiter.ApiCall(() => PortfolioApi.QueryCmConditionalOrderAsync(queryParams, cancellation), metadata, cancellation);
        }
    }

    public Task<BinanceResponse<BinanceOrder>> CancelOrderAsync(BinanceCancelOrderQueryParams queryParams, BinanceRequestPriority priority, CancellationToken cancellation)
    {
        var metadata = new BinanceApiCallMetadata(BinanceApiLimitsKey.PortfolioMargin, priority);
        // Follows the same pattern as QueryOrder: the type is read and then cleared, plain types
        // go to the plain endpoint, and for all others the order id is moved into the strategy id.
        var orderType = queryParams.OrderType;

        queryParams.OrderType = null;
        switch (orderType)
        {
            case nameof(OrderType.MARKET):
            case nameof(OrderType.LIMIT):
                return Limiter.ApiCall(() => PortfolioApi.CancelCmOrderAsync(queryParams, cancellation), metadata, cancellation);
            default:
                queryParams.StrategyId = queryParams.OrderId;
                queryParams.OrderId = null;
                return Limiter.ApiCall(() => PortfolioApi.CancelCmConditionalOrderAsync(queryParams, cancellation), metadata, cancellation);
        }
    }

    public async Task<BinanceResponse<BinanceCancelAllOrdersResult>> CancelAllOrdersAsync(string symbol, bool? isIsolated, BinanceRequestPriority priority, CancellationToken cancellation)
    {
        var metadata = new BinanceApiCallMetadata(BinanceApiLimitsKey.PortfolioMargin, priority);

        // Both cancel-all requests get a fresh parameter object with the same symbol and isolated
        // flag, and they run at the same time.
        var cancelAllOrdersTask = Limiter.ApiCall(() => PortfolioApi.CancelAllCmOrdersAsync(new(symbol, null) { IsIsolated = isIsolated }, cancellation), metadata, cancellation);
        var cancelAllConditionalOrdersTask = Limiter.ApiCall(() => PortfolioApi.CancelAllCmConditionalOrdersAsync(new(symbol, null) { IsIsolated = isIsolated }, cancellation), metadata, cancellation);

        await Task.WhenAll(cancelAllOrdersTask, cancelAllConditionalOrdersTask).WaitAsync(cancellation);
        // The plain cancel error is checked first, then the conditional one. When both succeed,
        // only the plain result is returned and the conditional result content is not included.
        if (cancelAllOrdersTask.Result.Error is not null)
            return cancelAllOrdersTask.Result;
        if (cancelAllConditionalOrdersTask.Result.Error is not null)
            return cancelAllConditionalOrdersTask.Result;
        return cancelAllOrdersTask.Result;
    }

    public Task<BinanceResponse<BinanceAccountTrade[]>> GetAccountTradesAsync(BinanceAccountTradesQueryParams queryParams, BinanceRequestPriority priority, CancellationToken cancellation)
    {
        // The caller's query parameters are passed through unchanged and only the plain
        // coin-margined trades endpoint is used.
        return Limiter.ApiCall(() => PortfolioApi.GetCmAccountTradesAsync(queryParams, cancellation), new(BinanceApiLimitsKey.PortfolioMargin, priority), cancellation);
    }

    public Task<BinanceResponse<BinancePosition[]>> GetPositionsAsync(BinanceRequestPriority priority, CancellationToken cancellation)
    {
        // Here new() sends default query parameters, so positions are not filtered by symbol on
        // this side.
        return Limiter.ApiCall(() => PortfolioApi.GetCmPositionsAsync(new(), cancellation), new(BinanceApiLimitsKey.PortfolioMargin, priority), cancellation);
    }

    public Task<BinanceResponse<BinanceLeverageInfo[]>> GetLeverageInfoAsync(BinanceRequestPriority priority, CancellationToken cancellation)
    {
        return Limiter.ApiCall(() => PortfolioApi.GetCmLeverageInfoAsync(new(), cancellation), new(BinanceApiLimitsKey.PortfolioMargin, priority), cancellation);
    }

    public Task<BinanceResponse<BinancePositionMode>> GetPositionModeAsync(BinanceRequestPriority priority, CancellationToken cancellation)
    {
        return Limiter.ApiCall(() => PortfolioApi.GetCmPositionModeAsync(new(), cancellation), new(BinanceApiLimitsKey.PortfolioMargin, priority), cancellation);
    }

    public Task<BinanceResponse<BinanceResult>> ChangePositionModeAsync(bool isDualSidePosition, BinanceRequestPriority priority, CancellationToken cancellation)
    {
        // The flag is wrapped in its own parameter object; true asks for dual-side (hedge)
        // positions.
        return Limiter.ApiCall(() => PortfolioApi.ChangeCmPositionModeAsync(new BinanceChangePositionModeQueryParams(isDualSidePosition), cancellation), new(BinanceApiLimitsKey.PortfolioMargin, priority), cancellation);
    }

    public Task<BinanceResponse<BinanceIncome[]>> GetIncomeHistoryAsync(BinanceIncomeHistoryQueryParams queryParams, BinanceRequestPriority priority, CancellationToken cancellation)
    {
        // The caller's income history parameters are forwarded unchanged under the same limits
        // key.
        return Limiter.ApiCall(() => PortfolioApi.GetCmIncomeHistory(queryParams, cancellation), new(BinanceApiLimitsKey.PortfolioMargin, priority), cancellation);
    }

    public Task<BinanceResponse<BinanceLeverage>> ChangeLeverageAsync(string symbol, int leverage, BinanceRequestPriority priority, CancellationToken cancellation)
    {
        // The leverage value is sent as given, and range checks are left to the server response.
        return Limiter.ApiCall(() => PortfolioApi.ChangeCmLeverageAsync(new BinanceChangeLeverageQueryParams
        {
            Symbol = symbol,
            Leverage = leverage
        }, cancellation), new(BinanceApiLimitsKey.PortfolioMargin, priority), cancellation);
    }

    public Task<BinanceResponse<BinanceCancelAllOrdersResult>> CancelOrdersAsync(string symbol, long[] orderIdArray, BinanceRequestPriority priority, CancellationToken cancellation)
    {
        // Cancelling a list of orders by id is not offered by this client. The method throws
        // NotSupportedException for every input, and no request is made.
        throw new NotSupportedException();
    }
}
