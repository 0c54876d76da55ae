namespace HyperliquidVendor.Models;

using System;
using Newtonsoft.Json;

/// <summary>
/// Order information.
/// </summary>
internal class HyperliquidOrderInfo
{
	/// <summary>
	/// Order Id.
	/// </summary>
	[JsonProperty("oid")]
	public long Id { get; set; }

	/// <summary>
	/// The symbol name of this instance.
	/// </summary>
	[JsonProperty("coin")]
	public string SymbolName { get; set; }

	/// <summary>
	/// Ask order represented by A and Bid by B.
	/// </summary>
	[JsonProperty("side")]
	public string Side { get; set; }

	/// <summary>
	/// Formatted limit price.
	/// </summary>
	[JsonProperty("limitPx")]
	public string FormattedLimitPrice { get; set; }

	/// <summary>
	/// The order limit price, if applicable.
	/// </summary>
	public double? LimitPrice => NumberParser.ParseOrDefault(FormattedLimitPrice, default(double?));

	/// <summary>
	/// Formatted size.
	/// </summary>
	[JsonProperty("sz")]
	public string FormattedSize { get; set; }

	/// <summary>
	/// The order size, if available.
	/// </summary>
	public double? Size => NumberParser.ParseOrDefault(FormattedSize, default(double?));
	
	/// <summary>
	/// Formatted origin size.
	/// </summary>
	[JsonProperty("origSz")]
	public string FormattedOriginSize { get; set; }

	/// <summary>
	/// The order origin size, if applicable.
	/// </summary>
	public double? OriginSize => NumberParser.ParseOrDefault(FormattedOriginSize, default(double?));
	
	/// <summary>
	/// The timestamp of the order.
	/// </summary>
	[JsonProperty("timestamp")]
	public long Timestamp { get; set; }

	/// <summary>
	/// The order status time.
	/// </summary>
	public DateTime Time => DateTimeOffset.FromUnixTimeMilliseconds(Timestamp).UtcDateTime;
}
