// The stream subscription requests the vendor sends (market: ElraZo.cs, UpdateStreamingSubscriptions; account: Connect). Its classes
// stand in ElraZo.13.cs, which this build leaves out (see ElraZo.csproj); this is the one copy built, with the
// members the vendor sets.
using System.Text.Json.Serialization;

namespace ElraZo.WebSocketApi
{
    public abstract class WebSocketRequestBase
    {
        [JsonPropertyName("sessionid")] public string SessionId { get; set; }
    }

    /// <summary>Subscribes the session to the symbols' events of the kinds in Filter.</summary>
    public sealed class WebSocketRequestMarketUpdates : WebSocketRequestBase
    {
        [JsonPropertyName("symbols")] public string[] Symbols { get; set; }
        [JsonPropertyName("filter")] public string[] Filter { get; set; }
    }

    /// <summary>Subscribes the session to the account events named in Events.</summary>
    public sealed class WebSocketRequestAccountUpdates : WebSocketRequestBase
    {
        [JsonPropertyName("events")] public string[] Events { get; set; }
        [JsonPropertyName("excludeAccounts")] public string[] ExcludeAccounts { get; set; }
    }
}
