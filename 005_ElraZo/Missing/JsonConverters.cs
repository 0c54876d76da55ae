// The part's JSON converters (namespace ElraZo.JsonConverters), absent from the repository and written from the models
// that name them. The brokerage answers a list of one as a bare object and an empty list as the string "null", so
// these read either form.
using System.Text.Json;
using System.Text.Json.Serialization;

namespace ElraZo.JsonConverters
{
    /// <summary>Reads T[] from a JSON array, a single item (a list of one), or null / the string "null" (none).</summary>
    public class NewtonJsonArrayToJsonArray<T> : JsonConverter<T[]>
    {
        public override T[] Read(ref Utf8JsonReader reader, Type typeToConvert, JsonSerializerOptions options)
        {
            switch (reader.TokenType)
            {
                case JsonTokenType.Null:
                    return null;
                case JsonTokenType.String when reader.GetString() is "null" or "":
                    // "null" or an empty string: nothing.
                    return null;
                case JsonTokenType.StartArray:
                    return JsonSerializer.Deserialize<T[]>(ref reader, options);
                default:
                    return new[] { JsonSerializer.Deserialize<T>(ref reader, options) };
            }
        }

        public override void Write(Utf8JsonWriter writer, T[] value, JsonSerializerOptions options)
            => JsonSerializer.Serialize(writer, value, options);
    }

    /// <summary>The same reading as NewtonJsonArrayToJsonArray, under the name the watch-list models use.</summary>
    public sealed class SingleOrArrayConverter<T> : NewtonJsonArrayToJsonArray<T>
    {
    }

    /// <summary>Reads T from an object, and null from JSON null or the string "null" the brokerage sends for an empty section.</summary>
    public sealed class StringNullToObjectConverter<T> : JsonConverter<T> where T : class
    {
        public override T Read(ref Utf8JsonReader reader, Type typeToConvert, JsonSerializerOptions options)
        {
            if (reader.TokenType is JsonTokenType.Null or JsonTokenType.String)
                return null;
            return JsonSerializer.Deserialize<T>(ref reader, options);
        }

        public override void Write(Utf8JsonWriter writer, T value, JsonSerializerOptions options)
            => JsonSerializer.Serialize(writer, value, options);
    }
}
