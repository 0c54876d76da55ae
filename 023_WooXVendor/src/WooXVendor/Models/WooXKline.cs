/*
 * Holds one candle whose open, close, high, low, volume, amount and count values Newtonsoft binds
 * from same-named JSON fields; Time converts the raw timestamp on each read.
 */
#nullable enable
using System;
using Newtonsoft.Json;
using WooXVendor.API;

namespace WooXVendor.Models
{
    internal class WooXKline
    {
        private double? open;
        private double? close;
        private double? high;
        private double? low;
        private double? volume;
        private double? amount;
        private long? count;
        
        /// <summary>
        /// Without JsonProperty, Newtonsoft's default contract skips this internal field, so Time
        /// reflects only a value assigned here directly.
        /// </summary>
        internal long? timestamp;

        [JsonProperty("open")]
        public double? Open
        {
            get => open;
            set => open = value;
        }

        [JsonProperty("close")]
        public double? Close
        {
            get => close;
            set => close = value;
        }

        [JsonProperty("high")]
        public double? High
        {
            get => high;
            set => high = value;
        }

        [JsonProperty("low")]
        public double? Low
        {
            get => low;
            set => low = value;
        }

        [JsonProperty("volume")]
        public double? Volume
        {
            get => volume;
            set => volume = value;
        }

        [JsonProperty("amount")]
        public double? Amount
        {
            get => amount;
            set => amount = value;
        }

        [JsonProperty("count")]
        public long? Count
        {
            get => count;
            set => count = value;
        }

        /// <summary>
        /// Exposed as a non-nullable DateTime, unlike the DateTime? Time on the order and trade
        /// models, even though timestamp itself is nullable.
        /// </summary>
        public DateTime Time => TimeConverter.FromTimestamp(timestamp);
    }
}
