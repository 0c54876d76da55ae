using Newtonsoft.Json;
using 낭;

namespace BellaVio.Internal {
    /// <summary>
    /// Order history page. Priors_Complete reports whether earlier events were included.
    /// </summary>
    internal class OrderHistoryResponse : 낭냿 {

        [JsonProperty("ORDER_EVENTS")]
        public 낭냪[] OrderEvents { get; set; }

        [JsonProperty("FILLS_CORRECT")]
        public string FillsCorrect { get; set; }

        [JsonProperty("PRIORS_COMPLETE")]
        public bool Priors_Complete { get; set; }
    }
}
