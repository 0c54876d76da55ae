/*
 * Deserializes a futures ticker's best bid and ask prices and sizes from JSON, extending
 * TickerBase with these fields. Each price and size is nullable, so a key missing from the message
 * leaves null rather than zero. The raw millisecond timestamp is kept in an internal field and
 * converted only when Time is read.
 */
using System;
using KuCoinVendor.Api;
using Newtonsoft.Json;
using TradingPlatform.BusinessLayer;

namespace KuCoinVendor.Futures
{
    internal class FuturesTicker : TickerBase
    {
        private double? bestAsk;
        /// <summary>
        /// Best ask price
        /// </summary>
        [JsonProperty("bestAskPrice")]
        public double? BestAsk
        {
            get
            {
                return bestAsk;
            }
            set
            {
                bestAsk = value;
            }
        }

        private double? bestAskSize;
        /// <summary>
        /// Best ask size
        /// </summary>
        [JsonProperty("bestAskSize")]
        public double? BestAskSize
        {
            get
            {
                return bestAskSize;
            }
            set
            {
                bestAskSize = value;
            }
        }

        private double? bestBid;
        /// <summary>
        /// Best bid price
        /// </summary>
        [JsonProperty("bestBidPrice")]
        public double? BestBid
        {
            get
            {
                return bestBid;
            }
            set
            {
                bestBid = value;
            }
        }

        private double? bestBidSize;
        /// <summary>
        /// Best bid size
        /// </summary>
        [JsonProperty("bestBidSize")]
        public double? BestBidSize
        {
            get
            {
                return bestBidSize;
            }
            set
            {
                bestBidSize = value;
            }
        }

        /// <summary>
        /// Bound to the ts key. Although the field is internal rather than public, the JsonProperty
        /// attribute opts it into Newtonsoft deserialization.
        /// </summary>
        [JsonProperty("ts")]
        internal long? timestamp;
        public DateTime Time
        {
            get
            {
                // With no ts value, Time falls back to default(DateTime), the minimum DateTime,
                // instead of null, and the conversion is left to TimeUtils.FromUnixMilliseconds.
                if (timestamp.HasValue)
                {
                    return TimeUtils.FromUnixMilliseconds(timestamp.Value);
                }
                return default(DateTime);
            }
        }
    }
}
