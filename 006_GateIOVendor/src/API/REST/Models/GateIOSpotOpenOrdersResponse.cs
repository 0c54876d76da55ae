/*
 * Open spot orders for one currency pair. Orders has a private setter but is still filled, because
 * Newtonsoft.Json uses non-public setters on properties marked with JsonProperty.
 */
using GateIOVendor.API.REST.JsonConverters;
using GateIOVendor.API.REST.Models;
using Newtonsoft.Json;

namespace GateIOVendor.API.REST.Models
{
    class GateIOSpotOpenOrdersResponse
    {
        [JsonProperty("currency_pair")]
        public string SymbolName { get; set; }
        [JsonProperty("total")]
        public int Total { get; set; }
        [JsonProperty("orders")]
        public GateIOSpotOrder[] Orders { get; private set; }


    }
}
