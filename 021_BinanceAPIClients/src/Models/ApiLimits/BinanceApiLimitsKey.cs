/*
 * Identifies one weight-limit bucket by route prefix and limit type, with value equality so it can
 * key the limiter's state dictionary.
 */
using System;

namespace BinanceAPI.Clients.Models.ApiLimits
{
    public readonly struct BinanceApiLimitsKey : IEquatable<BinanceApiLimitsKey>
    {
        public string Route { get; }
        public BinanceApiLimitType LimitType { get; }

        public BinanceApiLimitsKey(string route, BinanceApiLimitType limitType)
        {
            Route = route;
            LimitType = limitType;
        }

        /// <summary>
        /// Presets build a new value on each access and match dictionary entries by value, not by
        /// reference. MarginIP and MarginUserId share the sapi route and differ only in type.
        /// </summary>
        public static BinanceApiLimitsKey Spot => new BinanceApiLimitsKey("api", BinanceApiLimitType.IP);
        public static BinanceApiLimitsKey MarginIP => new BinanceApiLimitsKey("sapi", BinanceApiLimitType.IP);
        public static BinanceApiLimitsKey MarginUserId => new BinanceApiLimitsKey("sapi", BinanceApiLimitType.UserId);
        public static BinanceApiLimitsKey UsdtFutures => new BinanceApiLimitsKey("fapi", BinanceApiLimitType.IP);
        public static BinanceApiLimitsKey CoinFutures => new BinanceApiLimitsKey("dapi", BinanceApiLimitType.IP);
        public static BinanceApiLimitsKey PortfolioMargin => new BinanceApiLimitsKey("papi", BinanceApiLimitType.IP);

        public override string ToString() => $"Route = {Route}, Type = {LimitType}";

        /// <summary>
        /// Uses the invariant-culture comparer, not ordinal; GetHashCode uses the same comparer, so
        /// equal keys hash alike.
        /// </summary>
        public bool Equals(BinanceApiLimitsKey other)
            => string.Equals(Route, other.Route, StringComparison.InvariantCulture) && LimitType == other.LimitType;

        public override bool Equals(object obj)
        {
            return obj is BinanceApiLimitsKey other && Equals(other);
        }

        public override int GetHashCode()
        {
            unchecked
            {
                // A null Route hashes as 0; the route hash is multiplied by 397 before the type is
                // XORed in.
                return ((Route != null ? StringComparer.InvariantCulture.GetHashCode(Route) : 0) * 397) ^ (int)LimitType;
            }
        }
    }
}
