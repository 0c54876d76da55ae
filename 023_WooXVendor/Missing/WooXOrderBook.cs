using Newtonsoft.Json;

namespace WooXVendor
{
    /// <summary>Price levels as [price, quantity] pairs (what WooXOrderBookManager hands its subscribers).</summary>
    internal class WooXOrderBookSnapshot
    {
        [JsonProperty("asks")]
        public double[][] Asks { get; set; } = new double[0][];

        [JsonProperty("bids")]
        public double[][] Bids { get; set; } = new double[0][];
    }

    /// <summary>The book requested over the stream (WooXConnector.RequestOrderBook), taken at Ts.</summary>
    internal class WooXOrderBook : WooXOrderBookSnapshot
    {
        [JsonProperty("ts")]
        public long Ts { get; set; }
    }

    /// <summary>A change of the book from the stream: levels changed since PrevTs (a quantity of 0 removes the level).</summary>
    internal class WooXDepthUpdate : WooXOrderBookSnapshot
    {
        [JsonProperty("prevTs")]
        public long PrevTs { get; set; }

        [JsonProperty("ts")]
        public long Ts { get; set; }
    }

    internal delegate void WooXOrderBookEventHandler(WooXSymbol symbol, WooXOrderBookSnapshot orderBook);
}
