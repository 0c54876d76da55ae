using System;
using System.Text.Json.Serialization;

namespace OandaV20Vendor.OandaAPIWrapper.DataTypes;

/// <summary>
/// A pending order of the account (entry orders and the stop-loss, take-profit and trailing orders on a trade).
/// Written from OandaV20Vendor's callers.
/// </summary>
internal class OrderOanda
{
	[JsonPropertyName("id")]
	public string Id { get; set; }
	[JsonPropertyName("type")]
	public OrderTypeOanda OrderType { get; set; }
	[JsonPropertyName("instrument")]
	public string InstrumentId { get; set; }
	[JsonPropertyName("units")]
	public double Amount { get; set; }
	[JsonPropertyName("price")]
	public double Price { get; set; }
	[JsonPropertyName("tradeID")]
	public string TradeID { get; set; }
	[JsonPropertyName("distance")]
	public double Distance { get; set; }
	[JsonPropertyName("trailingStopValue")]
	public double TrailingStopValue { get; set; }
	[JsonPropertyName("timeInForce")]
	public TimeInForceOanda TimeInForce { get; set; }
	[JsonPropertyName("gtdTime")]
	public DateTime GTDTime { get; set; }
	[JsonPropertyName("createTime")]
	public DateTime CreationTime { get; set; }
	[JsonPropertyName("state")]
	public string State { get; set; }
	[JsonPropertyName("takeProfitOnFill")]
	public SlTpDetails TakeProfitOnFill { get; set; }
	[JsonPropertyName("stopLossOnFill")]
	public SlTpDetails StopLossOnFill { get; set; }
	[JsonPropertyName("trailingStopLossOnFill")]
	public TrailingStopLossDetails TrailingStopLossOnFill { get; set; }
}
