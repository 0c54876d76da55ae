/*
 * Pairs the limits key, which picks the limiter state, with the priority, which picks that state's
 * gate and weight threshold.
 */
namespace BinanceAPI.Clients.Models.ApiLimits
{
    public class BinanceApiCallMetadata
    {
        public BinanceApiLimitsKey ApiLimitsKey { get; }
        public BinanceRequestPriority Priority { get; }

        public BinanceApiCallMetadata(BinanceApiLimitsKey apiLimitsKey, BinanceRequestPriority priority)
        {
            ApiLimitsKey = apiLimitsKey;
            Priority = priority;
        }
    }
}
