/*
 * Holds an order book stream update: asks and bids as arrays of numeric arrays, with prevTs stored
 * in Ts.
 */
namespace Unbroken.WooXVendor
{
    using Newtonsoft.Json;

    internal class ClientOrderBookStreamUpdateData :
        ClientStreamMessageData
    {
        [JsonProperty("prevTs")]
        public long Ts { get; set; }

        [JsonProperty("asks")]
        public double[][] Asks { get; set; }

        [JsonProperty("bids")]
        public double[][] Bids { get; set; }
    }
}
