/*
 * Error body with the label and message keys, read through Newtonsoft.Json.
 */
using Newtonsoft.Json;

namespace GateIOVendor.API.REST.Models
{
    class GateIOErrorResponse
    {
        [JsonProperty("label")]
        public string Label { get; set; }
        [JsonProperty("message")]
        public string Message { get; set; }

    }
}
