using Newtonsoft.Json;
using 낭;

namespace BellaVio.Internal {
    /// <summary>
    /// The strategy id arrives as a string here.
    /// </summary>
    internal class StrategyIdResponse : 낭냿 {

        [JsonProperty("STRATEGY_ID")]
        public string StrategyId { get; set; }
    }
}
