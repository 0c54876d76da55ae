namespace KuCoinVendor.Api.Common
{
    using Newtonsoft.Json;

    /// <summary>
    /// What every order message of the exchange carries (the base of the part's FilledOrder, the payload of the
    /// private order-change topic): symbol, side, price, size and the client's own id; the order id, its type and
    /// whether it is a stop order each message kind gives in its own way.
    /// </summary>
    internal abstract class OrderBase
    {
        internal abstract string OrderId { get; }

        internal abstract OrderType OrderType { get; }

        internal abstract bool IsStopOrder { get; }

        [JsonProperty("symbol")]
        public string Symbol { get; set; }

        [JsonProperty("side")]
        public OrderSide? Side { get; set; }

        [JsonProperty("price")]
        public double? Price { get; set; }

        [JsonProperty("size")]
        public double? Size { get; set; }

        [JsonProperty("clientOid")]
        public string ClientOid { get; set; }
    }
}
