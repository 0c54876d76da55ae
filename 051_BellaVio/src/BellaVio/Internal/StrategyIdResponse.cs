/*
 * Holds a single strategy ID, kept as the raw string.
 */
using Newtonsoft.Json;
using 낭;

namespace BellaVio.Internal {
    internal class StrategyIdResponse : ResponseMessage {

        [JsonProperty("STRATEGY_ID")]
        public string StrategyId { get; set; }
    }
}
