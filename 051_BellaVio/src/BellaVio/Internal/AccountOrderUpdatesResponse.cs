using Newtonsoft.Json;
using 낭;

namespace BellaVio.Internal {
    /// <summary>
    /// Live order updates for one account.
    /// </summary>
    internal class AccountOrderUpdatesResponse : 낭냿 {

        [JsonProperty("ACCOUNT")]
        public string Account { get; set; }

        [JsonProperty("ORDER_EVENTS")]
        public 낭냪[] OrderEvents { get; set; }
    }
}
