/*
 * Reads a strategy ID range as nullable From and Limit values, each null when its key is absent.
 */
using Newtonsoft.Json;
using 낭;

namespace BellaVio.Internal {
    internal class StrategyIdRangeResponse : ResponseMessage, 낭냖 {

        [JsonProperty("STRATEGY_ID_FROM")]
        public long? From { get; set; }

        [JsonProperty("STRATEGY_ID_LIMIT")]
        public long? Limit { get; set; }
    }
}
