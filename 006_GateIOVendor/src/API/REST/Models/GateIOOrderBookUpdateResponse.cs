/*
 * Incremental order book update that serves both spot and futures feeds. The raw s and contract
 * keys are private and reach callers only through InstrumentId, which passes an instrument type
 * and a symbol to OrderProcessor.GetInstrumentId. Bids and asks use the level converter, and U and
 * u give the first and last update ids of the batch.
 */
using GateIOVendor.API.REST.JsonConverters;
using GateIOVendor.API.REST.Models;
using Newtonsoft.Json;
using System;

namespace GateIOVendor.API.REST.Models
{
    class GateIOOrderBookUpdateResponse
    {
        [JsonProperty("t")]
        internal long? time;
        [JsonProperty("s")]
        string s;
        [JsonProperty("contract")]
        string contract;
        /// <summary>
        /// A null or empty s selects futures with contract, even if contract is also null; any
        /// non-empty s selects spot and ignores contract.
        /// </summary>
        public string InstrumentId { 
            get
            {
                if (string.IsNullOrEmpty(s)) return OrderProcessor.GetInstrumentId(API.GateIOInstrumentType.Futures, contract);
                return OrderProcessor.GetInstrumentId(API.GateIOInstrumentType.Spot, s);
            }  
        }

        [Newtonsoft.Json.JsonConverter(typeof(GateIOOrderBookLevelItemConverter))]
        [JsonProperty("bids")]
        public GateIOOrderBookLevelItem[] Bids;
        [Newtonsoft.Json.JsonConverter(typeof(GateIOOrderBookLevelItemConverter))]
        [JsonProperty("asks")]
        public GateIOOrderBookLevelItem[] Asks;

        [JsonProperty("U")]
        public long FirstUpdateId { get; set; }
        [JsonProperty("u")]
        public long LastUpdateId { get; set; }

        /// <summary>
        /// t is read as Unix milliseconds and converted to UTC; a missing t gives default(DateTime)
        /// instead of throwing.
        /// </summary>
        public DateTime Time
        {
            get
            {
                if (!time.HasValue) return default(DateTime);
                return DateTimeOffset.FromUnixTimeMilliseconds(time.Value).UtcDateTime;
            }
        }
    }
}
