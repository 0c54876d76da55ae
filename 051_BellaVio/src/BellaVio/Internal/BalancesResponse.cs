using Newtonsoft.Json;
using 낭;

namespace BellaVio.Internal {
    /// <summary>
    /// Balances payload. It stays null when the key is absent.
    /// </summary>
    internal class BalancesResponse : 낭냿 {

        [JsonProperty("BALANCES")]
        public 낭낺[] Balances { get; set; }
    }
}
