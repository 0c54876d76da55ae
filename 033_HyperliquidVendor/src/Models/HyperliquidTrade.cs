namespace HyperliquidVendor.Models;

using System;
using Newtonsoft.Json;

/// <summary>
/// Represents a trade that has been executed between a buyer and seller on Hyperliquid.
/// </summary>
internal class HyperliquidTrade
{
	/// <summary>
	/// The trading symbol with the Hyperliquid name as found via the meta API endpoints.
	/// </summary>
	[JsonProperty("coin")]
	public string SymbolName { get; set; }
	
	/// <summary>
	/// The side which triggered the trade: "B" for a buy aggressor, "A" for a sell aggressor.
	/// </summary>
	[JsonProperty("side")]
	public string AbbreviatedSide { get; set; }
	
	/// <summary>
	/// The trade execution price represented as a string after edge rounding has been applied.
	/// </summary>
	[JsonProperty("px")]
	public string FormattedPrice { get; set; }
	
	/// <summary>
	/// The trade execution price represented as a double.
	/// </summary>
	public double Price => NumberParser.ParseOrDefault(FormattedPrice, 0d);
	
	/// <summary>
	/// The trade execution size represented as a string after edge rounding has been applied.
	/// </summary>
	[JsonProperty("sz")]
	public string FormattedSize { get; set; }
	
	/// <summary>
	/// The trade execution size represented as a double.
	/// </summary>
	public double Size => NumberParser.ParseOrDefault(FormattedSize, 0d);
	
	/// <summary>
	/// The millisecond timestamp of the trade execution.
	/// </summary>
	[JsonProperty("time")]
	public long TimeMilliseconds { get; set; }

	/// <summary>
	/// The trade execution time in UTC.
	/// </summary>
	public DateTime Time => DateTimeOffset.FromUnixTimeMilliseconds(TimeMilliseconds).UtcDateTime;

	/// <summary>
	/// An array of buyer and seller addresses
	/// </summary>
	[JsonProperty("users")]
	public string[] Users { get; set; }

	/// <summary>
	/// The address of the buyer of the trade
	/// </summary>
	public string Buyer => Users.Length == 2 ? Users[0] : null;
	
	/// <summary>
	/// The address of the seller of the trade
	/// </summary>
	public string Seller => Users.Length == 2 ? Users[1] : null;
}
