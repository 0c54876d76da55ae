/*
 * Adds the ACCOUNT name to the BALANCES array inherited from a balances message.
 */
using Newtonsoft.Json;
using BellaVio.Internal;

namespace BellaVio.Models {
    internal class AccountBalances : BalancesResponse, 낭.낭냴 {

        [JsonProperty("ACCOUNT")]
        public string AccountName { get; set; }
    }
}
