#nullable disable

namespace HyperliquidVendor.Models;

using Newtonsoft.Json;

/// <summary>
/// A user fills message response.
/// </summary>
internal class HyperliquidUserFills
{
	/// <summary>
	/// True if snapshot data.
	/// </summary>
	[JsonProperty("isSnapshot")]
	public bool? IsSnapshot { get; set; }

	/// <summary>
	/// User address.
	/// </summary>
	[JsonProperty("user")]
	public string User { get; set; }

	/// <summary>
	/// Order fill information.
	/// </summary>
	[JsonProperty("fills")]
	public HyperliquidUserFill[] Trades { get; set; }
}
