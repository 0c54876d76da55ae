/*
 * Models one order-book level read from JSON: symbol, level id, side, and an optional size and
 * price.
 */
using Newtonsoft.Json;
using System;

namespace Bitmex.Api.Models
{
    public class BitmexLevel2Item
    {
        [JsonProperty(PropertyName = "symbol")]
        public String Symbol { get; private set; }

        [JsonProperty(PropertyName = "id")]
        public Int64 Id { get; private set; }

        [JsonProperty(PropertyName = "side")]
        public BitmexSide Side { get; private set; }

        /// <summary>
        /// Size and price are nullable, so a message that omits them leaves null, which ToString
        /// prints as an empty value.
        /// </summary>
        [JsonProperty(PropertyName = "size")]
        public Double? Size { get; private set; }

        [JsonProperty(PropertyName = "price")]
        public Double? Price { get; private set; }

        public override string ToString()
        {
            return $"{Id} Price: {Price} Size: {Size}";
        }
    }
}
