/*
 * Base for every subscription request body; it holds the "type" JSON field that each subclass
 * inherits.
 */
using System;

using Newtonsoft.Json;

namespace HyperliquidVendor
{
    internal class HyperliquidSubscriptionRequest
    {
        [JsonProperty("type")]
        public string Type { get; private set; }

        public HyperliquidSubscriptionRequest(string type)
        {
            Type = type;
        }
    }
}
