// A change of the book from the stream (levels changed since PrevTs, a quantity of 0 removes the level) and the book
// WooXOrderBookManager hands its subscribers (all its levels) are the part's ClientOrderBookUpdateData (src/Unbroken):
// one handler takes both.
global using WooXDepthUpdate = Unbroken.WooXVendor.ClientOrderBookUpdateData;
global using WooXOrderBookSnapshot = Unbroken.WooXVendor.ClientOrderBookUpdateData;
using Newtonsoft.Json;

namespace WooXVendor
{
    /// <summary>The book requested over the stream (WooXConnector.RequestOrderBook), taken at Ts.</summary>
    internal class WooXOrderBook : WooXOrderBookSnapshot
    {
        [JsonProperty("ts")]
        public long Ts { get; set; }
    }

    internal delegate void WooXOrderBookEventHandler(WooXSymbol symbol, WooXOrderBookSnapshot orderBook);
}
