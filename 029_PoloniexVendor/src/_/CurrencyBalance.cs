/*
 * Holds one balance split into the free amount, the amount on orders and a BTC-denominated value,
 * each bound to its JSON key. Nothing here keeps the three consistent, and a missing key leaves
 * its value at 0.
 */
using Newtonsoft.Json;

namespace 낷
{
    class CurrencyBalance
    {
        private double available;
        private double onOrders;
        private double btcValue;

        [JsonProperty(PropertyName = "available")]
        public double Available
        {
            get { return available; }
            set { available = value; }
        }

        [JsonProperty(PropertyName = "onOrders")]
        public double OnOrders
        {
            get { return onOrders; }
            set { onOrders = value; }
        }

        [JsonProperty(PropertyName = "btcValue")]
        public double BTCValue
        {
            get { return btcValue; }
            set { btcValue = value; }
        }
    }
}
