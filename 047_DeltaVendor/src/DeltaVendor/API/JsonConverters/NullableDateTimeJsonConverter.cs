/*
 * Reads a date from a JSON string with the invariant culture and yields null whenever no date can
 * be parsed.
 */
using System;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Text.Json;
using System.Text.Json.Serialization;
namespace DeltaVendor.API.JsonConverters;
/// <summary>
/// Converter from a date string to nullable datetime, adjusted to UTC
/// </summary>
public class NullableDateTimeJsonConverter : JsonConverter<DateTime?>
{
    public override bool CanConvert(Type typeToConvert)
    {
        return typeToConvert == typeof(DateTime?);
    }

    public override DateTime? Read(ref Utf8JsonReader reader, Type typeToConvert, JsonSerializerOptions options)
    {
        if (reader.TokenType == JsonTokenType.String)
        {
            ReadOnlySpan<char> text = reader.GetString().AsSpan();
            // An empty string gives null without trying to parse it.
            if (!text.IsEmpty)
            {
                // A time that carries a +02:00 offset is moved two hours back, so the result is
                // expressed in UTC.
                if (DateTime.TryParse(text, CultureInfo.InvariantCulture,
                        DateTimeStyles.AdjustToUniversal, out DateTime result)) return result;
            }
        }

        // The default of DateTime? is null, so numbers, other non-string tokens and unparsable
        // text all give null.
        return default;
    }

    public override void Write(Utf8JsonWriter writer, DateTime? value, JsonSerializerOptions options)
    {
    }
}
