/*
 * Models for two JSON payloads read with Newtonsoft.Json: an account state wrapper and an order
 * book snapshot. The snapshot stores the raw millisecond timestamp and the nested levels array.
 * Each read derives a UTC Time and separate Asks and Bids arrays from them.
 */
using System;

using Newtonsoft.Json;

namespace HyperliquidVendor
{
    internal class HyperliquidAccountStateResponse
    {
        [JsonProperty("clearinghouseState")]
        public HyperliquidClearinghouseState AccountInfo { get; set; }
    }

    internal class HyperliquidOrderBook
    {
        private string symbolName;
        [JsonProperty("coin")]
        public string SymbolName { get => symbolName; set => symbolName = value; }

        // берем "time":1747658589445
        private long timeMilliseconds;
        [JsonProperty("time")]
        public long TimeMilliseconds { get => timeMilliseconds; set => timeMilliseconds = value; }
        /// <summary>
        /// Treats TimeMilliseconds as milliseconds since the Unix epoch and returns it as a UTC
        /// DateTime.
        /// </summary>
        public DateTime Time => DateTimeOffset.FromUnixTimeMilliseconds(TimeMilliseconds).UtcDateTime;

        // Bids,Asks
        private HyperliquidPriceLevel[][] levels;
        [JsonProperty("levels")]
        public HyperliquidPriceLevel[][] Levels { get => levels; set => levels = value; }
        public HyperliquidPriceLevel[] Asks
        {
            get
            {
                // Levels must hold exactly two arrays, with bids at index 0 and asks at index 1.
                // Any other length gives an empty array for both sides.
                if (Levels.Length != 2)
                {
                    return new HyperliquidPriceLevel[0];
                }

                return Levels[1];
            }
        }
        public HyperliquidPriceLevel[] Bids
        {
            get
            {
                if (Levels.Length != 2)
                {
                    return new HyperliquidPriceLevel[0];
                }

                return Levels[0];
            }
        }
    }

}
