/*
 * Models one live trade as received in JSON, with a short text form for display.
 */
using Newtonsoft.Json;
using System;

namespace Bitmex.Api.Models
{
    public class BitmexLiveTrade
    {
        /// <summary>
        /// The internal setter lets code in this assembly overwrite the timestamp after
        /// deserialization; the other properties are set only through deserialization.
        /// </summary>
        [JsonProperty(PropertyName = "timestamp")]
        public DateTime Timestamp { get; internal set; }

        [JsonProperty(PropertyName = "symbol")]
        public String Symbol { get; private set; }

        [JsonProperty(PropertyName = "side")]
        public BitmexSide Side { get; private set; }

        /// <summary>
        /// Size and gross value are whole numbers here, whereas the history trade model keeps size
        /// as a double.
        /// </summary>
        [JsonProperty(PropertyName = "size")]
        public Int64 Size { get; private set; }

        [JsonProperty(PropertyName = "price")]
        public Double Price { get; private set; }

        [JsonProperty(PropertyName = "tickDirection")]
        public BitmexTickDirection TickDirection { get; private set; }

        [JsonProperty(PropertyName = "trdMatchID")]
        public String Id { get; private set; }

        [JsonProperty(PropertyName = "grossValue")]
        public Int64? GrossValue { get; private set; }

        [JsonProperty(PropertyName = "homeNotional")]
        public Double? HomeNotional { get; private set; }

        [JsonProperty(PropertyName = "foreignNotional")]
        public Double? ForeignNotional { get; private set; }

        public override string ToString()
        {
            return $"{Timestamp} Symbol: {Symbol} Price: {Price} Size: {Size}";
        }
    }
}
