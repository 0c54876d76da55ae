using System;
using System.Collections.Generic;
using System.Text.Json.Serialization;

namespace OandaV20Vendor.OandaAPIWrapper.DataTypes;

/// <summary>
/// One line of the price stream: the instrument's bid and ask buckets (best first) at a time; a line of type
/// HEARTBEAT is a heartbeat. Written from OandaV20Vendor's quote and level-2 callers.
/// </summary>
internal class Price : IHeartbeat
{
	[JsonPropertyName("type")]
	public string Type { get; set; }
	[JsonPropertyName("instrument")]
	public string InstrumentId { get; set; }
	[JsonPropertyName("time")]
	public DateTime Time { get; set; }
	[JsonPropertyName("bids")]
	public List<PriceBucket> Bids { get; set; } = new();
	[JsonPropertyName("asks")]
	public List<PriceBucket> Asks { get; set; } = new();
	[JsonPropertyName("tradeable")]
	public bool Tradeable { get; set; }

	public bool IsHeartbeat() => Type == "HEARTBEAT";
}
