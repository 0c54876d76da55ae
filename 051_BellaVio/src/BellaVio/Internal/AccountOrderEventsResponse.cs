/*
 * Deserialization target for a message that pairs an account name with its array of order update
 * events, read from the ACCOUNT and ORDER_EVENTS keys.
 */
using Newtonsoft.Json;
using 낭;
using BellaVio.Models;

namespace BellaVio.Internal {
    internal class AccountOrderEventsResponse : ResponseMessage {

        [JsonProperty("ACCOUNT")]
        public string Account { get; set; }

        [JsonProperty("ORDER_EVENTS")]
        public ValratecOrderUpdateModel[] OrderEvents { get; set; }
    }
}
