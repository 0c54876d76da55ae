/*
 * Holds one channel entry of a subscription message, mapping the JSON name to Channel and
 * product_ids to the symbols it covers; setters are internal.
 */
using CoinbaseProVendor.Models;

namespace CoinbaseProVendor.Base
{
    using Newtonsoft.Json;
    using System;

    internal class CoinbaseChannels
    {
        private CoinbaseMessageType channel;
        private string[] productIds;



        [JsonProperty("name")]
        public CoinbaseMessageType Channel { get => channel; internal set => channel = value; }
        [JsonProperty("product_ids")]
        public String[] ProductIds { get => productIds; internal set => productIds = value; }
    }
}
