/*
 * Holds request-rate limits read from JSON as decimals: a sustained and a burst value for
 * matching-engine calls, and the same pair for non-matching-engine calls.
 */
namespace DeribitVendor.API
{
    internal class Limits
    {
        [Newtonsoft.Json.JsonProperty("matching_engine")]
        public decimal MatchingEngine { get; set; }
        [Newtonsoft.Json.JsonProperty("matching_engine_burst")]
        public decimal MatchingEngineBurst { get; set; }
        [Newtonsoft.Json.JsonProperty("non_matching_engine")]
        public decimal NonMatchingEngine { get; set; }
        [Newtonsoft.Json.JsonProperty("non_matching_engine_burst")]
        public decimal NonMatchingEngineBurst { get; set; }
    }
}
