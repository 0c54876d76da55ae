/*
 * Order book snapshot. The id, current and update keys map to longs, while asks and bids are
 * public fields whose arrays of price levels are read by GateIOOrderBookLevelItemConverter rather
 * than by default binding.
 */
using GateIOVendor.API.REST.JsonConverters;
using GateIOVendor.API.REST.Models;
using Newtonsoft.Json;

namespace GateIOVendor.API.REST.Models
{
    class GateIOOrderBookSnapshotResponse
    {
        [JsonProperty("id")]
        public long Id { get; set; }
        [JsonProperty("current")]
        public long Current { get; set; }
        [JsonProperty("update")]
        public long Update { get; set; }
        [Newtonsoft.Json.JsonConverter(typeof(GateIOOrderBookLevelItemConverter))]
        [JsonProperty("asks")]
        public GateIOOrderBookLevelItem[] Asks;
        [Newtonsoft.Json.JsonConverter(typeof(GateIOOrderBookLevelItemConverter))]
        [JsonProperty("bids")]
        public GateIOOrderBookLevelItem[] Bids;
    }
}
