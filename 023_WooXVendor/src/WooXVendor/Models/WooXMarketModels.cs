/*
 * Holds four Newtonsoft market-data models: a funding rate, a ticker with symbol, mark price and
 * 24-hour close, a single price update, and a bid and ask quote. Every numeric field is nullable,
 * so values missing from the JSON stay null. The price update and the quote keep a raw timestamp
 * in an internal field without JsonProperty and convert it to a DateTime each time Time is read.
 */
#nullable enable
using System;
using Newtonsoft.Json;

namespace WooXVendor.Models
{
    internal class WooXFundingRate
    {
        private double? fundingRate;
        
        /// <summary>
        /// The JSON fundingRate value is exposed under the name Price.
        /// </summary>
        [JsonProperty("fundingRate")]
        public double? Price
        {
            get => fundingRate;
            set => fundingRate = value;
        }
    }

    internal partial class WooXTicker
    {
        private string symbol;
        private double? markPrice;
        private double? closePrice;
        
        [JsonProperty("symbol")]
        public string Symbol
        {
            get => symbol;
            set => symbol = value;
        }

        [JsonProperty("mark_price")]
        public double? MarkPrice
        {
            get => markPrice;
            set => markPrice = value;
        }

        /// <summary>
        /// The JSON name starts with a digit, so it cannot be a C# identifier and is mapped
        /// explicitly onto ClosePrice.
        /// </summary>
        [JsonProperty("24h_close")]
        public double? ClosePrice
        {
            get => closePrice;
            set => closePrice = value;
        }
    }

    internal partial class WooXPriceUpdate
    {
        private double? price;
        
        internal long? timestamp;

        [JsonProperty("price")]
        public double? Price
        {
            get => price;
            set => price = value;
        }

        public DateTime Time => TimeConverter.FromTimestamp(timestamp);
    }

    internal partial class WooXQuote
    {
        private double? askPrice;
        private double? askSize;
        private double? bidPrice;
        private double? bidSize;
        
        internal long? timestamp;

        [JsonProperty("ask")]
        public double? AskPrice
        {
            get => askPrice;
            set => askPrice = value;
        }

        [JsonProperty("askSize")]
        public double? AskSize
        {
            get => askSize;
            set => askSize = value;
        }

        [JsonProperty("bid")]
        public double? BidPrice
        {
            get => bidPrice;
            set => bidPrice = value;
        }

        [JsonProperty("bidSize")]
        public double? BidSize
        {
            get => bidSize;
            set => bidSize = value;
        }

        public DateTime Time => TimeConverter.FromTimestamp(timestamp);
    }
}
