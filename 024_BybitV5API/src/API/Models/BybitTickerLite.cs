/*
 * Minimal ticker that binds only the symbol, last price and index price from JSON, each nullable.
 */
using System.Text.Json.Serialization;

namespace BybitV5API.API.Models;

public class BybitTickerLite
{
	[JsonPropertyName("lastPrice")]
	public double? LastPrice { get; set; }

	[JsonPropertyName("indexPrice")]
	public double? IndexPrice { get; set; }

	[JsonPropertyName("symbol")]
	public string? Symbol { get; set; }

	public BybitTickerLite()
	{
	}
}
