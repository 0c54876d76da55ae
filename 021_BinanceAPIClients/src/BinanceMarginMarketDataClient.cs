using BinanceAPI.Clients.Abstractions;
using BinanceAPI.Clients.Business;
using BinanceAPI.Clients.Extensions;
using BinanceAPI.Clients.Models;
using BinanceAPI.Clients.Models.ApiLimits;
using BinanceAPI.Models.MarketData;
using StreamConnectionManager.Abstractions;

namespace BinanceAPI.Clients;

/// <summary>
/// Market data of the margin market: the spot market-data calls (same /api/v3 routes and Spot limit
/// bucket) plus the cross margin pairs under /sapi, counted against the MarginIP bucket.
/// </summary>
public class BinanceMarginMarketDataClient(BinanceClientConfig config, BinanceApiLimiter apiLimiter, IDebugLogger logger)
    : BinanceSpotMarketDataClient(config, apiLimiter, logger), IBinanceMarginMarketDataClient
{
    private IBinanceMarginMarketDataApi MarginMarketDataApi => field ??= this.CreateMarketDataApi<IBinanceMarginMarketDataApi>(Config);

    /// <summary>
    /// All cross margin pairs; the route wants the API key header, taken from the config.
    /// </summary>
    public Task<BinanceResponse<BinanceCrossMarginPair[]>> GetAllCrossMarginPairsAsync(BinanceRequestPriority priority, CancellationToken cancellation)
    {
        return Limiter.ApiCall(() => MarginMarketDataApi.GetAllCrossMarginPairsAsync(Config.ApiKey, cancellation),
            new BinanceApiCallMetadata(BinanceApiLimitsKey.MarginIP, priority), cancellation);
    }
}
