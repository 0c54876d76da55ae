/*
 * Reads JSON values into nullable longs. It takes a JSON number through GetInt64 or a string
 * parsed as an invariant-culture integer, returns null for an empty or unparsable string, and
 * throws JsonException for any other token.
 */
using System;
using System.Globalization;
using System.Text.Json;
using System.Text.Json.Serialization;

namespace QuaroTro.API.JsonConverters
{
    public class NullableLongJsonConverter : JsonConverter<long?>
    {
        public override bool CanConvert(Type typeToConvert)
        {
            return typeToConvert == typeof(long?);
        }

        public override long? Read(ref Utf8JsonReader reader, Type typeToConvert, JsonSerializerOptions options)
        {
            // A numeric token with a fraction or outside the long range makes GetInt64 throw,
            // while the same text inside a string returns null.
            if (reader.TokenType == JsonTokenType.Number)
            {
                return reader.GetInt64();
            }
            // NumberStyles.Integer permits surrounding whitespace and a leading sign, so " -42 "
            // parses to -42, while "4.2" returns null.
            if (reader.TokenType == JsonTokenType.String)
            {
                var text = reader.GetString();
                if (!string.IsNullOrEmpty(text) && long.TryParse(text.AsSpan(), NumberStyles.Integer, CultureInfo.InvariantCulture, out var value))
                {
                    return value;
                }
                return null;
            }
            throw new JsonException($"Unexpected token {reader.TokenType} for an integer.");
        }

        public override void Write(Utf8JsonWriter writer, long? value, JsonSerializerOptions options)
        {
        }
    }
}
