namespace HyperliquidVendor.Models;

using Newtonsoft.Json;

/// <summary>
/// An individual order in the order book
/// </summary>
internal class HyperliquidBookLevel
{
	/// <summary>
	/// The price at which the bid/ask is available as a string with edge rounding correctly applied.
	/// </summary>
	[JsonProperty("px")]
	public string FormattedPrice { get; set; }
	
	/// <summary>
	/// The price at which the bid/ask is available.
	/// </summary>
	public double Price => NumberParser.ParseOrDefault(FormattedPrice, 0d);

	/// <summary>
	/// The size of the order as a string with edge rounding correctly applied.
	/// </summary>
	[JsonProperty("sz")]
	public string FormattedSize { get; set; }

	/// <summary>
	/// The size of the order.
	/// </summary>
	public double Size => NumberParser.ParseOrDefault(FormattedSize, 0d);

	/// <summary>
	/// Number of orders included in the level
	/// </summary>
	[JsonProperty("n")]
	public int QuotedLevels;

	/// <summary>
	/// Creates a copy of the order
	/// </summary>
	/// <returns></returns>
	public HyperliquidBookLevel Clone()
	{
		// Price and size are immutable strings, so sharing them gives an independent copy; the
		// parsed values are recomputed from them on each read.
		return new HyperliquidBookLevel
		{
			FormattedPrice = this.FormattedPrice,
			FormattedSize = this.FormattedSize,
			QuotedLevels = this.QuotedLevels
		};
	}
}
