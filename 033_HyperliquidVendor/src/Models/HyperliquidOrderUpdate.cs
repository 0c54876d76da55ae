namespace HyperliquidVendor.Models;

using System;
using Newtonsoft.Json;

/// <summary>
/// Information about an order status update.
/// </summary>
internal class HyperliquidOrderUpdate
{
	/// <summary>
	/// Order information.
	/// </summary>
	[JsonProperty("order")]
	public HyperliquidOrderInfo OrderInfo { get; set; }
	
	/// <summary>
	/// Order status.
	/// </summary>
	[JsonProperty("status")]
	public string Status { get; set; }
	
	/// <summary>
	/// Millisecond time when the status was reached.
	/// </summary>
	[JsonProperty("statusTimestamp")]
	public long StatusTimestamp { get; set; }
	
	/// <summary>
	/// Status time in UTC.
	/// </summary>
	public DateTime Time => DateTimeOffset.FromUnixTimeMilliseconds(StatusTimestamp).UtcDateTime;
}
