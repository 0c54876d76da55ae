/*
 * Reads JSON values into nullable doubles. It accepts either a JSON number or a numeric string
 * parsed with the invariant culture, turns an empty or unparsable string into null, and throws
 * JsonException for any other token type.
 */
using System;
using System.Globalization;
using System.Text.Json;
using System.Text.Json.Serialization;

namespace QuaroTro.API.JsonConverters
{
    public class NullableDoubleJsonConverter : JsonConverter<double?>
    {
        public override bool CanConvert(Type typeToConvert)
        {
            return typeToConvert == typeof(double?);
        }

        public override double? Read(ref Utf8JsonReader reader, Type typeToConvert, JsonSerializerOptions options)
        {
            if (reader.TokenType == JsonTokenType.Number)
            {
                return reader.GetDouble();
            }
            // NumberStyles.Float allows a sign, a decimal point and an exponent, so "1.5e3" parses
            // to 1500. "1,5" fails under the invariant culture and yields null rather than an
            // error.
            if (reader.TokenType == JsonTokenType.String)
            {
                var text = reader.GetString();
                if (!string.IsNullOrEmpty(text) && double.TryParse(text.AsSpan(), NumberStyles.Float, CultureInfo.InvariantCulture, out var value))
                {
                    return value;
                }
                return null;
            }
            throw new JsonException($"Unexpected token {reader.TokenType} for a number.");
        }

        public override void Write(Utf8JsonWriter writer, double? value, JsonSerializerOptions options)
        {
        }
    }
}
