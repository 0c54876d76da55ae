/*
 * Carries one order book change: an optional sequence and the level it touches. The attribute
 * routes all deserialization through JsonDerivativeLevel2ChangesConverter, which also copies the
 * sequence into that level.
 */
namespace 냬
{
    using KuCoinVendor.API.DerivativeExchange;
    using Newtonsoft.Json;

    [JsonConverter(typeof(JsonDerivativeLevel2ChangesConverter))]
    internal class Level2Change
    {
        private long? sequence;
        private 납.OrderBookLevel item;

        public long? Seqence
        {
            get { return sequence; }
            set { sequence = value; }
        }

        public 납.OrderBookLevel Item
        {
            get { return item; }
            set { item = value; }
        }
    }
}
