/*
 * Same shape as the order events message: an account name plus ORDER_EVENTS entries, bound by
 * Newtonsoft.Json to these properties.
 */
using Newtonsoft.Json;
using 낭;
using BellaVio.Models;

namespace BellaVio.Internal {
    internal class AccountOrderUpdatesResponse : ResponseMessage {

        [JsonProperty("ACCOUNT")]
        public string Account { get; set; }

        [JsonProperty("ORDER_EVENTS")]
        public ValratecOrderUpdateModel[] OrderEvents { get; set; }
    }
}
