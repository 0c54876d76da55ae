using Newtonsoft.Json;
using PoloniexVendor.PoloniexAPI.Models;
using System.Collections.Generic;

namespace 낷
{
    /// <summary>
    /// Orderbook object model
    /// </summary>
    [JsonConverter(typeof(OrderbookConverter))]
    class Orderbook
    {
        private string symbol;

        /// <summary>
        /// SortedDictionary keeps prices in ascending order for asks and bids alike, so the best
        /// bid is the last key. Each price can appear only once.
        /// </summary>
        private SortedDictionary<double, double> asks;
        private SortedDictionary<double, double> bids;

        /// <summary>
        /// The symbol of the orderbook
        /// Ex. BTCUSDT
        /// </summary>
        public string Symbol
        {
            get { return this.symbol; }
            set { this.symbol = value; }
        }

        /// <summary>
        /// The asks on the orderbook
        /// </summary>
        public SortedDictionary<double, double> Asks
        {
            get { return this.asks; }
            set { this.asks = value; }
        }

        /// <summary>
        /// The bids on the orderbook
        /// </summary>
        public SortedDictionary<double, double> Bids
        {
            get { return this.bids; }
            set { this.bids = value; }
        }
    }
}
