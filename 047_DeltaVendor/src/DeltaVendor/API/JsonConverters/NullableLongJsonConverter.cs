/*
 * Reads a nullable long from a JSON number or from text, using the invariant culture.
 */
using System;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Text.Json;
using System.Text.Json.Serialization;
namespace DeltaVendor.API.JsonConverters;

/// <summary>
/// Converter from a number or string to nullable long
/// Returns null if the string is empty or can't be parsed
/// </summary>
public class NullableLongJsonConverter : JsonConverter<long?>
{
    public override bool CanConvert(Type typeToConvert)
    {
        return typeToConvert == typeof(long?);
    }

    public override long? Read(ref Utf8JsonReader reader, Type typeToConvert, JsonSerializerOptions options)
    {
        if (reader.TokenType == JsonTokenType.Number)
        {
            // GetInt64 throws a FormatException for a JSON number such as 1.5 or one beyond the
            // long range, rather than returning null.
            return reader.GetInt64();
        }
        else if (reader.TokenType == JsonTokenType.String)
        {
            var text = reader.GetString();
            if (!string.IsNullOrEmpty(text) &&
                long.TryParse(text.AsSpan(), NumberStyles.Integer, CultureInfo.InvariantCulture, out long result))
                return result;

            return null;
        }

        // Booleans, objects and arrays raise a NotSupportedException that names the token type.
        throw new NotSupportedException($"The token '{reader.TokenType}' could not be interpreted as long");
    }

    public override void Write(Utf8JsonWriter writer, long? value, JsonSerializerOptions options)
    {
    }
}
