/*
 * Spot balance for one currency. Available and locked are read through
 * JsonStringToDoubleOrDefaultConverter rather than default number parsing, while currency and
 * update_id bind directly to a string and an int.
 */
using GateIOVendor.API.REST.JsonConverters;
using GateIOVendor.API.REST.Models;
using Newtonsoft.Json;

#pragma warning disable IDE1006 // 命名样式
namespace GateIOVendor.API.REST.Models
{
    class GateIOSpotBalance
    {
        [JsonProperty("currency")]
        public string Asset { get; set; }
        [Newtonsoft.Json.JsonConverter(typeof(JsonStringToDoubleOrDefaultConverter))]
        [JsonProperty("available")]
        public double AvailableAmount { get; set; }
        [Newtonsoft.Json.JsonConverter(typeof(JsonStringToDoubleOrDefaultConverter))]
        [JsonProperty("locked")]
        public double LockedAmount { get; set; }
        [JsonProperty("update_id")]
        public int UpdateId { get; set; }
    }
}
#pragma warning restore IDE1006 // 命名样式
