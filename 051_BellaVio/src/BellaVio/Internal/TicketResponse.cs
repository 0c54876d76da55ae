/*
 * Holds the TICKET value of a response as a string.
 */
using Newtonsoft.Json;
using 낭;

namespace BellaVio.Internal {
    internal class TicketResponse : ResponseMessage {

        [JsonProperty("TICKET")]
        public string Ticket { get; set; }
    }
}
