/*
 * Reads booleans from JSON true, false, null or text tokens, mapping null and unrecognised text to
 * false.
 */
using System;
using System.Text;
using System.Text.Json;
using System.Text.Json.Serialization;
namespace DeltaVendor.API.JsonConverters;
public class BoolJsonConverter : JsonConverter<bool>
{
    public override bool CanConvert(Type typeToConvert)
    {
        return typeToConvert == typeof(bool);
    }

    public override bool Read(ref Utf8JsonReader reader, Type typeToConvert, JsonSerializerOptions options)
    {
        if (reader.TokenType == JsonTokenType.String)
        {
            // Text is accepted if bool.TryParse accepts it, for example "True" or "false". Any
            // other text, including an empty string, becomes false instead of raising an error.
            if (bool.TryParse(reader.GetString(), out bool result)) return result;
            return false;
        }

        if (reader.TokenType == JsonTokenType.True) return true;
        if (reader.TokenType is JsonTokenType.False or JsonTokenType.Null) return false;
        // Numbers, objects and arrays end here and raise an exception.
        throw new NotSupportedException($"The value '{reader.GetString()}' could not be interpreted as bool");
    }

    public override void Write(Utf8JsonWriter writer, bool value, JsonSerializerOptions options)
    {
    }
}
