/*
 * Holds the BALANCES array of account states from a balances message.
 */
using Newtonsoft.Json;
using 낭;

namespace BellaVio.Internal {
    internal class BalancesResponse : ResponseMessage {

        [JsonProperty("BALANCES")]
        public AccountState[] Balances { get; set; }
    }
}
