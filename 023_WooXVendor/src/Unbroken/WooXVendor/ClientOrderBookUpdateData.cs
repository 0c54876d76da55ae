/*
 * Holds an order book update with the same keys as the stream form, but prevTs lands in PrevTs.
 */
namespace Unbroken.WooXVendor
{
    using Newtonsoft.Json;

    internal class ClientOrderBookUpdateData :
        ClientStreamMessageData
    {
        [JsonProperty("prevTs")]
        public long PrevTs { get; set; }

        [JsonProperty("asks")]
        public double[][] Asks { get; set; }

        [JsonProperty("bids")]
        public double[][] Bids { get; set; }
    }
}
