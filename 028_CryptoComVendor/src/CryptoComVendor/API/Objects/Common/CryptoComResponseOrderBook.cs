/*
 * Holds the bid and ask sides of an order book snapshot as arrays of CryptoComOrderBookEntry; a
 * side absent from the JSON stays null rather than empty, so readers must check for null.
 */
using Newtonsoft.Json;

namespace CryptoComVendor.API.Objects.Common {

    internal class CryptoComResponseOrderBook {
        #region Properties
        [JsonProperty("bids")]
        public CryptoComOrderBookEntry[] Bids {
            get => bids;
            set => bids = value;
        }

        [JsonProperty("asks")]
        public CryptoComOrderBookEntry[] Asks {
            get => asks;
            set => asks = value;
        }
        #endregion
        #region Fields
        private CryptoComOrderBookEntry[] bids;
        private CryptoComOrderBookEntry[] asks;
        #endregion
    }
}
