using Newtonsoft.Json;
using System;

namespace CoinbaseProVendor.API
{
    /// <summary>
    /// A single trade from the feed. It is also the base for CoinbaseTicker.
    /// </summary>
    public class CoinbaseTrade : ICoinbaseTrade
    {
        /// <summary>
        /// Coinbase does not send this with the message. We set it manually
        /// which is why we have it in the base class
        /// </summary>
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

        /// <summary>
        /// Exchange time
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
        /// Trade identification number.
        /// </summary>
        [JsonProperty("trade_id")]
        public long TradeId 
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
        private long tradeId;

        /// <summary>
        /// Trade price.
        /// </summary>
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

        /// <summary>
        /// Trade volume.
        /// </summary>
        [JsonProperty("size")]
        public double Size 
        {
            get
            {
                return size;
            }
            set
            {
                size = value;
            }
        }
        private double size;

        /// <summary>
        /// Specifies if the trade was buyer or seller intitiated.
        /// </summary>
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
    }
}
