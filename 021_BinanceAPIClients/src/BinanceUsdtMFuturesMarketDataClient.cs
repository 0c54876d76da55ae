/*
 * Serves futures market data endpoints and sends every request through the rate limiter inherited
 * from the base client. Each public method builds a lambda that calls the matching method on a
 * lazily created API proxy. It hands that lambda to Limiter.ApiCall with a BinanceApiCallMetadata
 * that carries the UsdtFutures limits key and the caller's priority, so the request starts only
 * when the limiter invokes the lambda. The same cancellation token goes into the proxied call and
 * to the limiter, so cancellation can reach both the wait and the request. The recent trades and
 * trade history lookups pack their loose arguments into a BinanceTradesQueryParams object. The
 * trade history and aggregated trade history calls also pass Config.ApiKey, and the other
 * endpoints forward their arguments or query objects unchanged.
 */
using BinanceAPI.Clients.Abstractions;
using BinanceAPI.Clients.Business;
using BinanceAPI.Clients.Extensions;
using BinanceAPI.Clients.Models;
using BinanceAPI.Clients.Models.ApiLimits;
using BinanceAPI.Models.MarketData;
using BinanceAPI.QueryParams;
using Refit;
using StreamConnectionManager.Abstractions;

namespace BinanceAPI.Clients;

/// <summary>
/// Config, Limiter and the logger belong to the BinanceClient base, which receives all three
/// constructor arguments, and this class adds no state beyond the cached API proxy. Every method
/// hard-codes BinanceApiLimitsKey.UsdtFutures, so all requests from an instance are counted under
/// one limits key. Each method also reaches the proxy only inside a Limiter.ApiCall lambda, and an
/// endpoint added here keeps that pattern if it is to share the same limits.
/// </summary>
public class BinanceUsdtMFuturesMarketDataClient(
    BinanceClientConfig config,
    BinanceApiLimiter apiLimiter,
    IDebugLogger logger)
    : BinanceClient(config, apiLimiter, logger),
        IBinanceMarketDataClient, IBinanceFuturesMarketDataClient, IBinanceTestConnectivityClient
{
    /// <summary>
    /// Stays null until MarketDataApi is first read, and nothing else in this class assigns it.
    /// After that first read it holds the proxy for the life of the client.
    /// </summary>
    private IBinanceUsdtMFuturesMarketDataApi? _marketDataApi;
    /// <summary>
    /// The ??= builds the proxy from Config only while the field is null, so constructing the
    /// client creates no proxy and later calls reuse the first instance. Every read of this
    /// property sits inside a limiter lambda, so even proxy creation waits until the limiter runs
    /// the first request.
    /// </summary>
    private IBinanceUsdtMFuturesMarketDataApi MarketDataApi => _marketDataApi ??= this.CreateMarketDataApi<IBinanceUsdtMFuturesMarketDataApi>(Config);

    /// <inheritdoc/>
    public Task<BinanceResponse<object>> TestConnectivityAsync(
        BinanceRequestPriority priority,
        CancellationToken cancellation) =>
        Limiter.ApiCall(
            () => MarketDataApi.TestConnectivityAsync(cancellation),
            new BinanceApiCallMetadata(BinanceApiLimitsKey.UsdtFutures, priority),
            cancellation);

    /// <inheritdoc/>
    public Task<BinanceResponse<BinanceExchangeInfo>> GetExchangeInfoAsync(
        BinanceRequestPriority priority,
        CancellationToken cancellation) =>
        Limiter.ApiCall(
            () => MarketDataApi.GetExchangeInfoAsync(cancellation),
            new BinanceApiCallMetadata(BinanceApiLimitsKey.UsdtFutures, priority),
            cancellation);

    /// <inheritdoc/>
    public Task<BinanceResponse<BinanceOrderBook>> GetOrderBookAsync(
        string symbol,
        int limit,
        BinanceRequestPriority priority,
        CancellationToken cancellation) =>
        Limiter.ApiCall(
            () => MarketDataApi.GetOrderBookAsync(symbol, limit, cancellation),
            new BinanceApiCallMetadata(BinanceApiLimitsKey.UsdtFutures, priority),
            cancellation);

    /// <inheritdoc/>
    public Task<BinanceResponse<BinanceBar[]>> GetCandlestickDataAsync(
        string symbol,
        string interval,
        long start,
        long end,
        BinanceRequestPriority priority,
        CancellationToken cancellation) =>
        Limiter.ApiCall(
            () => MarketDataApi.GetCandlestickDataAsync(symbol, interval, start, end, cancellation),
            new BinanceApiCallMetadata(BinanceApiLimitsKey.UsdtFutures, priority),
            cancellation);

    /// <inheritdoc/>
    public Task<BinanceResponse<BinanceSymbolPriceTicker[]>> GetPriceTickersAsync(
        BinanceRequestPriority priority,
        CancellationToken cancellation) =>
        Limiter.ApiCall(
            () => MarketDataApi.GetPriceTickersAsync(cancellation),
            new BinanceApiCallMetadata(BinanceApiLimitsKey.UsdtFutures, priority),
            cancellation);

    /// <inheritdoc/>
    public Task<BinanceResponse<BinanceTicker[]>> GetTickersAsync(
        BinanceRequestPriority priority,
        CancellationToken cancellation) =>
        Limiter.ApiCall(
            () => MarketDataApi.GetTickersAsync(cancellation),
            new BinanceApiCallMetadata(BinanceApiLimitsKey.UsdtFutures, priority),
            cancellation);

    /// <inheritdoc/>
    public Task<BinanceResponse<BinanceOrderBookTicker[]>> GetBookTickersAsync(
        BinanceRequestPriority priority,
        CancellationToken cancellation) =>
        Limiter.ApiCall(
            () => MarketDataApi.GetBookTickersAsync(cancellation),
            new BinanceApiCallMetadata(BinanceApiLimitsKey.UsdtFutures, priority),
            cancellation);

    /// <inheritdoc/>
    public Task<BinanceResponse<BinanceTrade[]>> GetRecentTradesAsync(
        string symbol,
        int? limit,
        BinanceRequestPriority priority,
        CancellationToken cancellation) =>
        Limiter.ApiCall(
            () => MarketDataApi.GetRecentTradesAsync(
                new BinanceTradesQueryParams
                {
                    Symbol = symbol,
                    Limit = limit
                },
                cancellation),
            new BinanceApiCallMetadata(BinanceApiLimitsKey.UsdtFutures, priority),
            cancellation);

    /// <inheritdoc/>
    public Task<BinanceResponse<BinanceTrade[]>> GetTradesHistoryAsync(
        string symbol,
        int? limit,
        long? fromId,
        BinanceRequestPriority priority,
        CancellationToken cancellation) =>
        Limiter.ApiCall(
            () => MarketDataApi.GetTradesHistoryAsync(
                new BinanceTradesQueryParams
                {
                    Symbol = symbol,
                    Limit = limit,
                    FromId = fromId
                },
                Config.ApiKey,
                cancellation),
            new BinanceApiCallMetadata(BinanceApiLimitsKey.UsdtFutures, priority),
            cancellation);

    /// <inheritdoc/>
    public Task<BinanceResponse<BinanceAggregatedTrade[]>> GetAggregatedTradesHistoryAsync(
        BinanceAggregatedTradesQueryParams queryParams,
        BinanceRequestPriority priority,
        CancellationToken cancellation) =>
        Limiter.ApiCall(
            () => MarketDataApi.GetAggregatedTradesHistoryAsync(
                queryParams,
                Config.ApiKey,
                cancellation),
            new BinanceApiCallMetadata(BinanceApiLimitsKey.UsdtFutures, priority),
            cancellation);

    /// <inheritdoc/>
    public Task<BinanceResponse<BinanceOpenInterestStatistics[]>> GetOpenInterestHistoryAsync(
        BinanceOpenInterestHistoryQueryParams queryParams,
        BinanceRequestPriority priority,
        CancellationToken cancellation) =>
        Limiter.ApiCall(
            () => MarketDataApi.GetOpenInterestHistoryAsync(queryParams, cancellation),
            new BinanceApiCallMetadata(BinanceApiLimitsKey.UsdtFutures, priority),
            cancellation);

    /// <inheritdoc/>
    public Task<BinanceResponse<BinanceFundingRate[]>> GetFundingRateHistoryAsync(
        BinanceFundingRateHistoryQueryParams queryParams,
        BinanceRequestPriority priority,
        CancellationToken cancellation) =>
        Limiter.ApiCall(
            () => MarketDataApi.GetFundingRateHistoryAsync(queryParams, cancellation),
            new BinanceApiCallMetadata(BinanceApiLimitsKey.UsdtFutures, priority),
            cancellation);

    /// <inheritdoc/>
    public Task<BinanceResponse<BinancePremiumIndex[]>> GetPremiumIndicesAsync(
        BinanceRequestPriority priority,
        CancellationToken cancellation) =>
        Limiter.ApiCall(
            () => MarketDataApi.GetPremiumIndicesAsync(cancellation),
            new BinanceApiCallMetadata(BinanceApiLimitsKey.UsdtFutures, priority),
            cancellation);
}
