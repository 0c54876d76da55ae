/*
 * Holds one trade print read from JSON, with each member filled from its JsonProperty key and
 * nullable members left null when the key is absent. Time converts the raw SendTimeValue on each
 * read.
 */
using System;
using BellaVio.API;
using Newtonsoft.Json;

namespace BellaVio.Data
{
    internal class TradeRecord
    {
        [JsonProperty("SEND_TIME")]
        public long? SendTimeValue;

        [JsonProperty("EXCH_SYM")]
        public string SymbolId { get; set; }

        [JsonProperty("PRICE")]
        public double? Price { get; set; }

        [JsonProperty("SIZE")]
        public double? Size { get; set; }

        [JsonProperty("AGGRESSOR_SIDE")]
        public ValratecSide? AggressorSide { get; set; }

        [JsonProperty("TICK_DIRECTION")]
        public ValratecTickDirection? TickDerection { get; set; }

        [JsonProperty("TRADE_ID")]
        public string TradeId { get; set; }

        /// <summary>
        /// Canceled is a plain bool, so an absent key reads as false.
        /// </summary>
        [JsonProperty("CANCELED")]
        public bool Canceled { get; set; }

        public DateTime Time
        {
            get
            {
                // SendTimeValue goes to the converter unscaled, unlike the division by one million
                // in the order request record.
                return TimeConverter.FromUnixTime(this.SendTimeValue);
            }
        }
    }
}
