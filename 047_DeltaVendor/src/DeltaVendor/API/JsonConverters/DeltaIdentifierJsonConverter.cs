/*
 * Builds a DeltaIdentifier from a JSON integer or from text holding an integer, and returns the
 * default identifier for anything else.
 */
using System.Globalization;
using System.Text.Json;
using System.Text.Json.Serialization;
using DeltaVendor.API.Models;
namespace DeltaVendor.API.JsonConverters;

public class DeltaIdentifierJsonConverter : JsonConverter<DeltaIdentifier>
{
    public override bool CanConvert(Type typeToConvert)
    {
        return typeToConvert == typeof(DeltaIdentifier);
    }

    public override DeltaIdentifier Read(ref Utf8JsonReader reader, Type typeToConvert, JsonSerializerOptions options)
    {
        if (reader.TokenType == JsonTokenType.Number)
        {
            // GetInt64 throws a FormatException when the number has a fraction or lies outside the
            // long range.
            long value = reader.GetInt64();
            return new DeltaIdentifier(value);
        }

        if (reader.TokenType == JsonTokenType.String)
        {
            // Parsing uses the invariant culture, so "42" becomes DeltaIdentifier(42). Text such
            // as "4.2" or "" falls through to the default.
            if (long.TryParse(reader.GetString(), CultureInfo.InvariantCulture, out long value))
            {
                return new DeltaIdentifier(value);
            }
        }

        // Null, booleans and text that cannot be parsed all produce default(DeltaIdentifier)
        // rather than an error.
        return default;
    }

    public override void Write(Utf8JsonWriter writer, DeltaIdentifier value, JsonSerializerOptions options)
    {
    }
}
