/*
 * Reads a nullable double from a JSON number or from text, using the invariant culture.
 */
using System;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Text.Json;
using System.Text.Json.Serialization;
namespace DeltaVendor.API.JsonConverters;

/// <summary>
/// Converter from a number or string to nullable double
/// Returns null if the string is empty or can't be parsed
/// </summary>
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
            // JSON numbers are read directly, with no culture involved.
            return reader.GetDouble();
        }
        else if (reader.TokenType == JsonTokenType.String)
        {
            var text = reader.GetString();
            if (!string.IsNullOrEmpty(text) &&
                double.TryParse(text.AsSpan(), NumberStyles.Float, CultureInfo.InvariantCulture, out double result))
                return result;

            return null;
        }

        // Booleans, objects and arrays raise a NotSupportedException that names the token type.
        throw new NotSupportedException($"The token '{reader.TokenType}' could not be interpreted as double");
    }

    public override void Write(Utf8JsonWriter writer, double? value, JsonSerializerOptions options)
    {
    }
}
