#region Using directives

using System;
using System.Text.Json.Serialization;

using BybitV5API.Utils;

#endregion
namespace BybitV5API.API.Models;

/// <summary>
/// Represents a market order book
/// </summary>
public class BybitMarketOrderBook
{
	/// <summary>
	/// Asks array of [price string, amount string]
	/// </summary>
	[JsonPropertyName("a")]
	public double[][] Asks { get; set; }

	/// <summary>
	/// Bids array of [price string, amount string]
	/// </summary>
	[JsonPropertyName("b")]
	public double[][] Bids { get; set; }

	/// <summary>
	/// System generated UTC time
	/// </summary>
	public DateTime Time { get; set; }
}

/// <summary>
/// Represents a market trade
/// </summary>
public class BybitMarketTrade
{
	// NOTE: Not all information is listed; just what we need

	/// <summary>
	/// Trade Id
	/// </summary>
	[JsonPropertyName("execId")]
	public string TradeId { get; set; }

	/// <summary>
	/// Price of the trade
	/// </summary>
	[JsonPropertyName("price")]
	public double Price { get; set; }

	/// <summary>
	/// Size of the trade
	/// </summary>
	[JsonPropertyName("size")]
	public double Size { get; set; }

	/// <summary>
	/// Direction of trade - Buy, Sell
	/// </summary>
	[JsonPropertyName("side")]
	public BybitSide Side { get; set; }

	/// <summary>
	/// Timestamp in milliseconds with UTC time
	/// </summary>
	[JsonPropertyName("time")]
	public Int64? TimeMs { get; set; }

	/// <summary>
	/// UTC time converted from <see cref="TimeMs"/>
	/// </summary>
	public DateTime Time => TimeMs.FromMillisecondsToUtcDateTime();
}

/// <summary>
/// Open interest
/// </summary>
public class BybitOpenInterest
{
	/// <summary>
	/// Open interest, the number of outstanding contracts.
	/// It's also a key metric for asset liquidity.
	/// </summary>
	[JsonPropertyName("openInterest")]
	public double? OpenInterest { get; set; }

	/// <summary>
	/// Timestamp in millisecond
	/// </summary>
	[JsonPropertyName("timestamp")]
	public long? Timestamp { get; set; }

	/// <summary>
	/// Open interest timestamp in UTC
	/// </summary>
	[JsonPropertyName("symbol")]
	public DateTime Time => Timestamp == null ? default : Timestamp.FromMillisecondsToUtcDateTime();
}
