/*
 * Reads a nullable double from a JSON number or a numeric string. An empty or unparseable string
 * yields null instead of an error. Any other token type raises NotImplementedException, and
 * writing produces no output.
 */
using System;
using System.Globalization;
using System.Text.Json;
using System.Text.Json.Serialization;

namespace BybitV5API.API.JsonConverters;

public class BybitNullableDoubleJsonConverter : JsonConverter<double?>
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
		if (reader.TokenType == JsonTokenType.String)
		{
			string @string = reader.GetString();
			// NumberStyles.Float accepts a sign, a decimal point, an exponent and surrounding
			// whitespace, so "1e-5" parses; thousands separators such as "1,000" fail and give
			// null.
			if (!string.IsNullOrEmpty(@string) && double.TryParse(@string.AsSpan(), NumberStyles.Float, CultureInfo.InvariantCulture, out var result))
			{
				return result;
			}
			return null;
		}
		throw new NotImplementedException();
	}

	public override void Write(Utf8JsonWriter writer, double? value, JsonSerializerOptions options)
	{
	}
}
