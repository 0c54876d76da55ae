/*
 * Holds one top-of-book quote: best bid and ask with their sizes for a symbol at a timestamp.
 */
using Newtonsoft.Json;
using System;

namespace Bitmex.Api.Models
{
    public class BitmexQuote
    {
        [JsonProperty(PropertyName = "timestamp")]
        public DateTime Timestamp { get; private set; }

        [JsonProperty(PropertyName = "symbol")]
        public String Symbol { get; private set; }

        /// <summary>
        /// Prices and sizes are non-nullable, so a side missing from the payload reads as zero
        /// rather than null.
        /// </summary>
        [JsonProperty(PropertyName = "bidPrice")]
        public Double BidPrice { get; private set; }

        [JsonProperty(PropertyName = "bidSize")]
        public Int64 BidSize { get; private set; }

        [JsonProperty(PropertyName = "askPrice")]
        public Double AskPrice { get; private set; }

        [JsonProperty(PropertyName = "askSize")]
        public Int64 AskSize { get; private set; }
    }
}
