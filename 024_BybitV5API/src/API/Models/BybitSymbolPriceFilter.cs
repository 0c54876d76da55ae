/*
 * Maps a symbol's minimum price, maximum price and tick size from JSON, each nullable.
 */
using System.Text.Json.Serialization;

namespace BybitV5API.API.Models;

public class BybitSymbolPriceFilter
{
	[JsonPropertyName("minPrice")]
	public double? Min { get; set; }

	[JsonPropertyName("maxPrice")]
	public double? Max { get; set; }

	[JsonPropertyName("tickSize")]
	public double? Step { get; set; }
}
