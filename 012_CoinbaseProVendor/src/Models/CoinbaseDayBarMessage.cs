/*
 * Websocket ticker message model that Newtonsoft fills from snake_case JSON keys and that exposes
 * its daily figures through ICoinbaseDayBar. Unlike CoinbaseTrade, it reads ProductId straight
 * from the message, keeps TradeId as a string and keeps Volume30D as a decimal. It also carries
 * Sequence, Side, TradeId and Volume30D, which the interface does not expose. Its Type is fixed,
 * so every instance reports the ticker kind whatever JSON it came from.
 */
using CoinbaseProVendor.API;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using Newtonsoft.Json.Linq;
using System;

namespace CoinbaseProVendor.Models
{
    class CoinbaseDayBarMessage : CoinbaseWebsocketMessage, ICoinbaseDayBar
    {
        /// <summary>
        /// Fixed to Ticker, whose serialized name is "ticker" through the EnumMember on
        /// CoinbaseMessageType. Because the property has no setter, deserialization cannot change
        /// it.
        /// </summary>
        public override CoinbaseMessageType Type => CoinbaseMessageType.Ticker;

        /// <summary>
        /// Per-message sequence number, kept as a long and not part of ICoinbaseDayBar.
        /// </summary>
        [JsonProperty("sequence")]
        public long Sequence 
        {
            get
            {
                return sequence;
            }
            set
            {
                sequence = value;
            }
        }
        private long sequence;

        [JsonProperty("product_id")]
        public string ProductId 
        {
            get
            {
                return productId;
            }
            set
            {
                productId = value;
            }
        }
        private string productId;

        [JsonProperty("price")]
        public double Price 
        {
            get
            {
                return price;
            }
            set
            {
                price = value;
            }
        }
        private double price;

        [JsonProperty("open_24h")]
        public double Open24H 
        {
            get
            {
                return open24H;
            }
            set
            {
                open24H = value;
            }
        }
        private double open24H;

        [JsonProperty("volume_24h")]
        public double Volume24H
        {
            get
            {
                return volume24H;
            }
            set
            {
                volume24H = value;
            }
        }
        private double volume24H;

        [JsonProperty("low_24h")]
        public double Low24H 
        {
            get
            {
                return low24H;
            }
            set
            {
                low24H = value;
            }
        }
        private double low24H;

        [JsonProperty("high_24h")]
        public double High24H
        {
            get
            {
                return high24H;
            }
            set
            {
                high24H = value;
            }
        }
        private double high24H;

        /// <summary>
        /// Decimal rather than double, so the 30-day volume keeps the exact decimal digits of the
        /// JSON number instead of a binary approximation.
        /// </summary>
        [JsonProperty("volume_30d")]
        public decimal Volume30D
        {
            get
            {
                return volume30D;
            }
            set
            {
                volume30D = value;
            }
        }
        private decimal volume30D;

        /// <summary>
        /// Nullable, so an absent or null best_bid stays null; a plain double would make Newtonsoft
        /// throw on a JSON null. BestAsk below follows the same rule.
        /// </summary>
        [JsonProperty("best_bid")]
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

        private double? bestBid;

        [JsonProperty("best_ask")]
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
        private double? bestAsk;
        

        [JsonProperty("side")]
        public string Side
        {
            get
            {
                return side;
            }
            set
            {
                side = value;
            }
        }
        private string side;

        /// <summary>
        /// Newtonsoft parses an ISO 8601 time string into this DateTime during deserialization.
        /// </summary>
        [JsonProperty("time")] 
        public DateTime Time 
        {
            get 
            {
                return time;
            }
            set 
            {
                time = value;
            }
        }
        private DateTime time;

        /// <summary>
        /// Held as a string, so a numeric trade_id token is converted to its text;
        /// CoinbaseTrade.TradeId is a long instead.
        /// </summary>
        [JsonProperty("trade_id")] 
        public string TradeId 
        { 
            get 
            {
                return tradeId;
            }
            set 
            {
                tradeId = value;
            }
        }
        private string tradeId;

        /// <summary>
        /// Size of the most recent trade, exposed through ICoinbaseDayBar.LastSize.
        /// </summary>
        [JsonProperty("last_size")] 
        public double LastSize 
        { 
            get 
            {
                return lastSize;
            }
            set 
            {
                lastSize = value;
            }
        }
        private double lastSize;
    }
}
