#region Using directives

using System;

#endregion
namespace BybitV5API.API.Models;

/// <summary>
/// Represents a realtime market quote
/// </summary>
public class BybitRealtimeMarketQuote
{
	/// <summary>
	/// UTC time
	/// </summary>
	public DateTime Time { get; set; }
	public double AskPrice { get; set; }
	public double AskSize { get; set; }
	public double BidPrice { get; set; }
	public double BidSize { get; set; }
	/// <summary>
	/// A quote is usable only when all four sides are non-zero; a default instance is therefore
	/// invalid.
	/// </summary>
	public bool IsValid => AskPrice != 0 && BidPrice != 0 && AskSize != 0 && BidSize != 0;
}
