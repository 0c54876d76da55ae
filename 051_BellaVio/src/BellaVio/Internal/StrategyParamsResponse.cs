using Newtonsoft.Json;
using 낭;

namespace BellaVio.Internal {
    /// <summary>
    /// Strategy parameter updates.
    /// </summary>
    internal class StrategyParamsResponse : 낭냿 {

        [JsonProperty("PARAM_UPDATES")]
        public 낭낾[] StrategyParams { get; set; }
    }
}
