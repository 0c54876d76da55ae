/*
 * Reads one candle from a JSON array of strings by position, keeping a running index of the tokens
 * it has seen. Index 0 is a millisecond Unix time converted to a UTC DateTime, and indexes 1
 * through 6 are open, high, low, close, volume and turnover, parsed with the invariant culture.
 * Reading stops at the array's own closing bracket. Writing produces no output.
 */
using System;
using System.Globalization;
using System.Text.Json;
using System.Text.Json.Serialization;
using BybitV5API.API.Models;

namespace BybitV5API.API.JsonConverters;

/// <summary>
/// Each string element is mapped by its position, so the element order in the payload decides which
/// candle field receives each value.
/// </summary>
public class BybitCandlesJsonConverter : JsonConverter<BybitCandle>
{
	public override BybitCandle Read(ref Utf8JsonReader reader, Type typeToConvert, JsonSerializerOptions options)
	{
		// Position of the next element, advanced after each string or property name token, so an
		// unparseable string still uses up its slot.
		int num = 0;
		// Depth of the opening StartArray token, captured before the first Read so the matching
		// EndArray can be recognised later.
		int currentDepth = reader.CurrentDepth;
		BybitCandle result = new BybitCandle();
		while (reader.Read())
		{
			switch (reader.TokenType)
			{
			case JsonTokenType.String:
			{
				ReadOnlySpan<char> span;
				switch (num)
				{
				case 0:
				{
					// The time is parsed with the current culture's defaults rather than the
					// invariant culture; a value that fails to parse leaves Time at its default.
					if (long.TryParse(reader.GetString().AsSpan(), out var result3))
					{
						result.Time = DateTimeOffset.FromUnixTimeMilliseconds(result3).UtcDateTime;
					}
					break;
				}
				case 1:
				{
					span = reader.GetString().AsSpan();
					// The invariant culture keeps "101.5" parsing as 101.5 under cultures that use
					// a comma as the decimal mark. On failure the field keeps its default value.
					if (double.TryParse(span, CultureInfo.InvariantCulture, out var result7))
					{
						result.Open = result7;
					}
					break;
				}
				case 2:
				{
					span = reader.GetString().AsSpan();
					if (double.TryParse(span, CultureInfo.InvariantCulture, out var result4))
					{
						result.High = result4;
					}
					break;
				}
				case 3:
				{
					span = reader.GetString().AsSpan();
					if (double.TryParse(span, CultureInfo.InvariantCulture, out var result5))
					{
						result.Low = result5;
					}
					break;
				}
				case 4:
				{
					span = reader.GetString().AsSpan();
					if (double.TryParse(span, CultureInfo.InvariantCulture, out var result8))
					{
						result.Close = result8;
					}
					break;
				}
				case 5:
				{
					span = reader.GetString().AsSpan();
					if (double.TryParse(span, CultureInfo.InvariantCulture, out var result6))
					{
						result.Volume = result6;
					}
					break;
				}
				case 6:
				{
					span = reader.GetString().AsSpan();
					if (double.TryParse(span, CultureInfo.InvariantCulture, out var result2))
					{
						result.Turnover = result2;
					}
					break;
				}
				}
				break;
			}
			case JsonTokenType.EndArray:
				// Only the bracket at the starting depth ends the candle; any nested array's
				// EndArray is skipped without moving the index.
				if (reader.CurrentDepth == currentDepth)
				{
					return result;
				}
				continue;
			case JsonTokenType.PropertyName:
				// Property names are consumed and counted as positions but never stored, so an
				// object-shaped payload shifts which slot each value lands in.
				reader.GetString();
				break;
			default:
				// Numbers, booleans, nulls and start tokens reach this branch and do not advance
				// the index, so only string tokens fill fields.
				continue;
			}
			num++;
		}
		// Reached when the input ends before the closing bracket at the starting depth.
		throw new JsonException();
	}

	public override void Write(Utf8JsonWriter writer, BybitCandle value, JsonSerializerOptions options)
	{
	}
}
