/*
 * Holds one market trade: Newtonsoft binds price, size and side through the public properties, and
 * Time converts the stored timestamp each time it is read.
 */
#nullable enable
using System;
using Newtonsoft.Json;
using WooXVendor.API;

namespace WooXVendor.Models.Private
{
    internal class WooXMarketTrade : WooXSymbolMessage
    {
        private double? price;
        private double? size;
        private WooXSide? side;
        
        /// <summary>
        /// Without JsonProperty, Newtonsoft's default contract skips this internal field, so it
        /// only holds a value assigned to it directly.
        /// </summary>
        internal long? timestamp;

        [JsonProperty("price")]
        public double? Price
        {
            get => price;
            set => price = value;
        }

        [JsonProperty("size")]
        public double? Qty
        {
            get => size;
            set => size = value;
        }

        [JsonProperty("side")]
        public WooXSide? Side
        {
            get => side;
            set => side = value;
        }

        public DateTime? Time => TimeConverter.FromTimestamp(timestamp);
    }
}
