/*
 * Picks the concrete account message model for one JSON object. A copy of the reader scans the
 * object's top-level properties while the real reader stays on the opening brace, and the real
 * reader is then passed to the deserializer for the chosen type. An "error" property anywhere in
 * the object wins over "event"; otherwise the "event" value selects the order or heartbeat model.
 * Any exception is logged, the object is skipped and null is returned.
 */
using System;
using System.Text.Json;
using System.Text.Json.Serialization;

namespace ElraZo.WebSocketApi.Account;

using TradingPlatform.BusinessLayer;

internal sealed class MessageAccountConverter : JsonConverter<MessageAccountBase>
{
    #region Methods
    public override bool CanConvert(Type objectType) => objectType == typeof(MessageAccountBase);

    public override MessageAccountBase Read(ref Utf8JsonReader reader, Type type, JsonSerializerOptions options)
    {
        try
        {
            // Utf8JsonReader is a struct, so this assignment copies its position; reading
            // lookahead does not advance reader.
            var lookahead = reader;

            if (lookahead.TokenType is not JsonTokenType.StartObject)
                throw new JsonException();

            string _event = string.Empty;

            while (lookahead.Read())
            {
                if (lookahead.TokenType is JsonTokenType.EndObject)
                    break;

                if (lookahead.TokenType is not JsonTokenType.PropertyName)
                    throw new JsonException();

                string name = lookahead.GetString();

                lookahead.Read();

                // Property names are compared with the members' names regardless of case (the stream
                // sends "error" and "event", as the models' JSON names say).
                if (string.Equals(name, nameof(MessageAccountError.Error), StringComparison.OrdinalIgnoreCase))
                    return JsonSerializer.Deserialize<MessageAccountError>(ref reader);

                // Scanning goes on after the event name so that a later "error" property can still
                // take precedence. A non-string value makes GetString throw, and the catch turns
                // that into null.
                if (string.Equals(name, nameof(MessageAccountEventBase.Event), StringComparison.OrdinalIgnoreCase))
                {
                    _event = lookahead.GetString();
                    continue;
                }

                // Skips a nested object or array value so the next Read lands on the following
                // property name.
                lookahead.Skip();
            }

            // A missing or unknown event is skipped and yields null rather than an exception.
            if (_event is not (AccountEventNames.Order or AccountEventNames.Heartbeat))
                reader.Skip();

            return _event switch
            {
                AccountEventNames.Order => JsonSerializer.Deserialize<MessageAccountEventOrder>(ref reader),
                AccountEventNames.Heartbeat => JsonSerializer.Deserialize<MessageAccountEventHeartbeat>(ref reader),
                _ => default
            };
        }
        catch (Exception e)
        {
            Core.Instance.Loggers.Log(e);
            reader.Skip();
        }

        return default;
    }

    public override void Write(Utf8JsonWriter writer, MessageAccountBase value, JsonSerializerOptions options)
    {

    }
    #endregion
}
