/*
 * Maps a symbol's minimum leverage, maximum leverage and leverage step from JSON.
 */
using System.Text.Json.Serialization;

namespace BybitV5API.API.Models;

public class BybitSymbolLeverageFilter
{
	[JsonPropertyName("minLeverage")]
	public double Min { get; set; }

	[JsonPropertyName("maxLeverage")]
	public double Max { get; set; }

	[JsonPropertyName("leverageStep")]
	public double Step { get; set; }
}
