/*
 * Reads a subscription reply: its type field and the list of channels it covers, each parsed as a
 * CoinbaseChannels entry with name and product ids.
 */
using CoinbaseProVendor.Models;

namespace CoinbaseProVendor.Base
{
    using System.Collections.Generic;
    using Newtonsoft.Json;

    internal class CoinbaseChannelsJsonResponse
    {
        private CoinbaseSubscriptionType _type;
        private IList<CoinbaseChannels> channels;



        [JsonProperty("type")]
        public CoinbaseSubscriptionType Type { get => _type; internal set => _type = value; }
        [JsonProperty("channels")]
        public IList<CoinbaseChannels> Channels { get => channels; set => channels = value; }
    }
}
