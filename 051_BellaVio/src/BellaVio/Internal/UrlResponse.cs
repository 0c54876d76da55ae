/*
 * Holds the URL value of a response as a plain string.
 */
using Newtonsoft.Json;
using 낭;

namespace BellaVio.Internal {
    internal class UrlResponse : ResponseMessage {

        [JsonProperty("URL")]
        public string URL { get; set; }
    }
}
