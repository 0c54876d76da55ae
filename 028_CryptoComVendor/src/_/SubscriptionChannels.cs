/*
 * Payload listing channel names, serialized under the channels key.
 */
namespace 넌
{
    using Newtonsoft.Json;
    using System.Collections.Generic;

    internal class SubscriptionChannels
    {
        [JsonProperty("channels")]
        public IList<string> Channels { get; set; }
    }
}
