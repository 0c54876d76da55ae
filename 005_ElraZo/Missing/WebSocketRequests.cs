// The market-stream subscription request the vendor sends (ElraZo.cs, UpdateStreamingSubscriptions). Its classes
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
}
