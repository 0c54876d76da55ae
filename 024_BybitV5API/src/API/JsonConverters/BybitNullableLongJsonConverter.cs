/*
 * Reads a nullable long from a JSON number or an integer string. An empty or non-integer string
 * yields null. Any other token type raises NotImplementedException, and writing produces no
 * output.
 */
using System;
using System.Globalization;
using System.Text.Json;
using System.Text.Json.Serialization;

namespace BybitV5API.API.JsonConverters;

public class BybitNullableLongJsonConverter : JsonConverter<long?>
{
	public override bool CanConvert(Type typeToConvert)
	{
		return typeToConvert == typeof(long?);
	}

	public override long? Read(ref Utf8JsonReader reader, Type typeToConvert, JsonSerializerOptions options)
	{
		if (reader.TokenType == JsonTokenType.Number)
		{
			return reader.GetInt64();
		}
		if (reader.TokenType == JsonTokenType.String)
		{
			string @string = reader.GetString();
			// NumberStyles.Integer allows only a leading sign and surrounding whitespace, so "-42"
			// parses, while "1.5" or an out-of-range value gives null.
			if (!string.IsNullOrEmpty(@string) && long.TryParse(@string.AsSpan(), NumberStyles.Integer, CultureInfo.InvariantCulture, out var result))
			{
				return result;
			}
			return null;
		}
		throw new NotImplementedException();
	}

	public override void Write(Utf8JsonWriter writer, long? value, JsonSerializerOptions options)
	{
	}
}
