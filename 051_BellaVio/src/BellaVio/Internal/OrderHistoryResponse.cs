/*
 * An order history message: the ORDER_EVENTS array plus two status values, FILLS_CORRECT kept as a
 * raw string and PRIORS_COMPLETE bound to a bool.
 */
using Newtonsoft.Json;
using 낭;
using BellaVio.Models;

namespace BellaVio.Internal {
    internal class OrderHistoryResponse : ResponseMessage {

        [JsonProperty("ORDER_EVENTS")]
        public ValratecOrderUpdateModel[] OrderEvents { get; set; }

        [JsonProperty("FILLS_CORRECT")]
        public string FillsCorrect { get; set; }

        [JsonProperty("PRIORS_COMPLETE")]
        public bool Priors_Complete { get; set; }
    }
}
