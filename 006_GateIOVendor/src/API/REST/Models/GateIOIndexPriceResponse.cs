/*
 * Index price response that adds an idxPx value to GateIOMarketResponse; it is null when the key
 * is absent.
 */
using Newtonsoft.Json;

namespace GateIOVendor.API.REST.Models
{
    class GateIOIndexPriceResponse: GateIOMarketResponse
    {
        [JsonProperty("idxPx")]
        public double? IndexPrice { get; set; }
    }
}
