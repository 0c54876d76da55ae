/*
 * Writes int, long and decimal values, nullable or not, as JSON strings formatted with the
 * invariant culture, so 1.5m becomes "1.5" whatever the current culture. CanConvert limits the
 * converter to those six types, and reading always returns null.
 */
using System.Globalization;
using Newtonsoft.Json;

namespace BinanceAPI.Converters;

public class BinanceToStringConverter : JsonConverter
{
    public override void WriteJson(JsonWriter writer, object? value, JsonSerializer serializer)
    {
        switch (value)
        {
            case int i:
                writer.WriteValue(i.ToString(CultureInfo.InvariantCulture));
                break;
            case long l:
                writer.WriteValue(l.ToString(CultureInfo.InvariantCulture));
                break;
            case decimal d:
                writer.WriteValue(d.ToString(CultureInfo.InvariantCulture));
                break;
            // Other values fall back to their own ToString, and a null value writes a JSON null.
            default:
                writer.WriteValue(value?.ToString());
                break;
        }
    }

    public override object? ReadJson(JsonReader reader, Type objectType, object? existingValue, JsonSerializer serializer)
    {
        // No implementation, only serialization is supported
        return null;
    }

    public override bool CanConvert(Type objectType)
    {
        return objectType == typeof(int) || objectType == typeof(int?) ||
               objectType == typeof(long) || objectType == typeof(long?) ||
               objectType == typeof(decimal) || objectType == typeof(decimal?);
    }
}
