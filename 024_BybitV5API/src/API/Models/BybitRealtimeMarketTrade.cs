#region Using directives

using System;
using System.Text.Json.Serialization;

using BybitV5API.Utils;

#endregion
namespace BybitV5API.API.Models;

/// <summary>
/// Represents a realtime market trade
/// </summary>
public class BybitRealtimeMarketTrade
{
	/// <summary>
	/// Trade Id
	/// </summary>
	[JsonPropertyName("i")]
	public string TradeId { get; set; }

	/// <summary>
	/// Price of the trade
	/// </summary>
	[JsonPropertyName("p")]
	public double Price { get; set; }

	/// <summary>
	/// Size of the trade
	/// </summary>
	[JsonPropertyName("v")]
	public double Size { get; set; }

	/// <summary>
	/// Direction of trade - Buy, Sell
	/// </summary>
	[JsonPropertyName("S")]
	public BybitSide Side { get; set; }

	/// <summary>
	/// Trade timestamp in milliseconds with UTC time
	/// </summary>
	[JsonPropertyName("T")]
	public Int64? TimeMs { get; set; }

	/// <summary>
	/// UTC time converted from <see cref="TimeMs"/>
	/// </summary>
	public DateTime Time => TimeMs.FromMillisecondsToUtcDateTime();
}
