/*
 * Subscription request bodies serialized with Newtonsoft.Json. Each class adds its own JSON fields
 * to the inherited "type" field: "coin" for a per-symbol request, "coin" plus a "fast" flag for
 * the order book request, and "user" for a per-user request.
 */
using Newtonsoft.Json;

namespace HyperliquidVendor.API
{
    internal class HyperliquidSymbolSubscriptionRequest : HyperliquidSubscriptionRequest
    {
        [JsonProperty("coin")]
        public string SymbolName { get; private set; }
        public HyperliquidSymbolSubscriptionRequest(string type, string symbolName) : base(type)
        {
            SymbolName = symbolName;
        }
    }

    internal class HyperliquidOrderBookSubscriptionRequest : HyperliquidSymbolSubscriptionRequest
    {
        [JsonProperty("fast")]
        public bool Fast { get; private set; }
        public HyperliquidOrderBookSubscriptionRequest(string type, string symbolName, bool fast) : base(type, symbolName)
        {
            Fast = fast;
        }
    }

    internal class HyperliquidUserSubscriptionRequest : HyperliquidSubscriptionRequest
    {
        /// <summary>
        /// Unlike the other request properties, User has a public setter, so it can be changed
        /// after construction and before serialization.
        /// </summary>
        [JsonProperty("user")]
        public string User { get; set; }
        public HyperliquidUserSubscriptionRequest(string type, string user) : base(type)
        {
            User = user;
        }
    }
}
