/*
 * Maps a symbol's order-size limits from JSON: base and quote precision, quantity and amount
 * bounds, quantity step and the post-only maximum. Every field is nullable, so a value missing
 * from the payload stays null.
 */
using System.Text.Json.Serialization;

namespace BybitV5API.API.Models;

public class BybitSymbolLotSizeFilter
{
	[JsonPropertyName("basePrecision")]
	public double? BasePrecision { get; set; }

	[JsonPropertyName("quotePrecision")]
	public double? QuotePrecision { get; set; }

	[JsonPropertyName("minOrderQty")]
	public double? Min { get; set; }

	[JsonPropertyName("maxOrderQty")]
	public double? Max { get; set; }

	[JsonPropertyName("minOrderAmt")]
	public double? MinAmount { get; set; }

	[JsonPropertyName("maxOrderAmt")]
	public double? MaxAmount { get; set; }

	[JsonPropertyName("qtyStep")]
	public double? Step { get; set; }

	[JsonPropertyName("postOnlyMaxOrderQty")]
	public double? PostOnlyMax { get; set; }
}
