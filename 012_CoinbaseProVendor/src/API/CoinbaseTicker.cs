/*
 * Ticker payload that reuses every trade field from CoinbaseTrade and adds volume, ask and bid,
 * read from JSON under those lowercase names. It satisfies ICoinbaseQuote by pairing its own
 * settable Ask and Bid with the ProductId and Time inherited from CoinbaseTrade.
 */
namespace CoinbaseProVendor.API
{
    public class CoinbaseTicker : CoinbaseTrade, ICoinbaseQuote
    {
        [Newtonsoft.Json.JsonProperty("volume")]
        public double Volume
        {
            get
            {
                return volume;
            }
            set
            {
                volume = value;
            }
        }
        private double volume;

        /// <summary>
        /// Best ask price
        /// </summary>
        [Newtonsoft.Json.JsonProperty("ask")]
        public double Ask 
        {
            get
            {
                return ask;
            }
            set
            {
                ask = value;
            }
        }
        private double ask;

        /// <summary>
        /// Bid price
        /// </summary>
        [Newtonsoft.Json.JsonProperty("bid")]
        public double Bid 
        {
            get
            {
                return bid;
            }
            set
            {
                bid = value;
            }
        }
        private double bid;
    }
}
