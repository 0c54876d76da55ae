/*
 * Binds a limits key to the response header that carries its used weight and to its per-minute
 * maximum, with presets for each route.
 */
namespace BinanceAPI.Clients.Models.ApiLimits
{
    public readonly struct BinanceApiLimitsRule
    {
        public BinanceApiLimitsKey ApiLimitsKey { get; }
        public string HeaderName { get; }
        public int MaxUserWeight { get; }

        public BinanceApiLimitsRule(BinanceApiLimitsKey apiLimitsKey, string headerName, int maxUserWeight)
        {
            ApiLimitsKey = apiLimitsKey;
            HeaderName = headerName;
            MaxUserWeight = maxUserWeight;
        }

        /// <summary>
        /// Spot, both futures routes and PortfolioMargin read the same header name but have
        /// separate keys, so each keeps its own count.
        /// </summary>
        public static BinanceApiLimitsRule Spot => new BinanceApiLimitsRule(BinanceApiLimitsKey.Spot, "x-mbx-used-weight-1m", 6000);
        public static BinanceApiLimitsRule MarginIP => new BinanceApiLimitsRule(BinanceApiLimitsKey.MarginIP, "x-sapi-used-ip-weight-1m", 12000);
        /// <summary>
        /// The per-user margin bucket has a far larger limit, 180000, than the IP bucket of the
        /// same route at 12000.
        /// </summary>
        public static BinanceApiLimitsRule MarginUserId => new BinanceApiLimitsRule(BinanceApiLimitsKey.MarginUserId, "x-sapi-used-uid-weight-1m", 180000);
        public static BinanceApiLimitsRule UsdtFutures => new BinanceApiLimitsRule(BinanceApiLimitsKey.UsdtFutures, "x-mbx-used-weight-1m", 2400);
        public static BinanceApiLimitsRule CoinFutures => new BinanceApiLimitsRule(BinanceApiLimitsKey.CoinFutures, "x-mbx-used-weight-1m", 2400);
        public static BinanceApiLimitsRule PortfolioMargin => new BinanceApiLimitsRule(BinanceApiLimitsKey.PortfolioMargin, "x-mbx-used-weight-1m", 6000);
    }
}
