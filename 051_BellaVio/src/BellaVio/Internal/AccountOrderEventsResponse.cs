using Newtonsoft.Json;
using 낭;

namespace BellaVio.Internal {
    /// <summary>
    /// Order events for a single account.
    /// </summary>
    internal class AccountOrderEventsResponse : 낭냿 {

        [JsonProperty("ACCOUNT")]
        public string Account { get; set; }

        [JsonProperty("ORDER_EVENTS")]
        public 낭냪[] OrderEvents { get; set; }
    }
}
