/*
 * Data-contract model of one rate limit rule.
 */
using System.Runtime.Serialization;

namespace BinanceAPI.Models.MarketData
{
    [DataContract]
    public class BinanceRateLimits
    {
        [DataMember(Name = "rateLimitType")]
        public string Type { get; set; }

        [DataMember(Name = "interval")]
        public string Interval { get; set; }

        [DataMember(Name = "intervalNum")]
        public int IntervalNum { get; set; }

        [DataMember(Name = "limit")]
        public int Limit { get; set; }

        public override string ToString()
        {
            // Prints the interval unit followed by its count, so Interval "MINUTE" with
            // IntervalNum 1 prints "Interval: MINUTE 1".
            return $"{Type} | Interval: {Interval} {IntervalNum} | Limit: {Limit}";
        }
    }
}
