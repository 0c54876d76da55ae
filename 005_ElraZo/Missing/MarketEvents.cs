// The market-stream event base and its reading converter. Both stand in ElraZo.13.cs (MessageMarketEventBase,
// MarketEventJsonConverter), which this build leaves out (see ElraZo.csproj); this is the one copy built, with the same
// members and the same reading (the discriminator must be the first property; its name and values are hidden strings,
// so markers in this build).
using System.Text.Json;
using System.Text.Json.Serialization;
using TradingPlatform.BusinessLayer;

namespace ElraZo.WebSocketApi.Market
{
    /// <summary>The type field selects the concrete event class when the converter reads an event.</summary>
    public abstract class MessageMarketEventBase
    {
        [JsonPropertyName("type")] public string Type { get; set; }
        [JsonPropertyName("symbol")] public string Symbol { get; set; }
    }

    internal sealed class MarketEventJsonConverter : JsonConverter<MessageMarketEventBase>
    {
        public override bool CanConvert(Type objectType) => objectType == typeof(MessageMarketEventBase);

        public override MessageMarketEventBase Read(ref Utf8JsonReader reader, Type type, JsonSerializerOptions options)
        {
            try
            {
                var lookahead = reader;
                if (lookahead.TokenType != JsonTokenType.StartObject)
                    throw new JsonException();
                lookahead.Read();
                if (lookahead.TokenType != JsonTokenType.PropertyName || lookahead.GetString() != a.r.냎냝())
                    throw new JsonException();
                lookahead.Read();
                if (lookahead.TokenType != JsonTokenType.String)
                    throw new JsonException();
                var @event = lookahead.GetString();
                if (@event == a.r.낒낒())
                    return JsonSerializer.Deserialize<MessageMarketEventQuote>(ref reader);
                if (@event == a.r.낭냯())
                    return JsonSerializer.Deserialize<MessageMarketEventTrade>(ref reader);
                if (@event == a.r.낒낿())
                    return JsonSerializer.Deserialize<MessageMarketEventSummary>(ref reader);
                if (@event == a.r.낒낭())
                    return JsonSerializer.Deserialize<MessageMarketEventTimeSale>(ref reader);
                if (@event == a.r.냎냜())
                    return JsonSerializer.Deserialize<MessageMarketEventTradex>(ref reader);
                return null;
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex, null, LoggingLevel.Error);
            }
            return null;
        }

        public override void Write(Utf8JsonWriter writer, MessageMarketEventBase value, JsonSerializerOptions options)
        {
        }
    }
}

namespace ElraZo.WebSocketApi.Account
{
    /// <summary>The account stream's event names (the "event" values the converter tells apart).</summary>
    internal static class AccountEventNames
    {
        public const string Order = "order";
        public const string Heartbeat = "heartbeat";
    }
}
