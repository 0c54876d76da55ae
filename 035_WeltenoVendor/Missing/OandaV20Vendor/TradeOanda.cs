using System;
using System.Text.Json.Serialization;

namespace OandaV20Vendor.OandaAPIWrapper.DataTypes;

/// <summary>
/// An open trade of the account (a position of the hedging account). Written from OandaV20Vendor's callers.
/// </summary>
internal class TradeOanda
{
	[JsonPropertyName("id")]
	public string Id { get; set; }
	[JsonPropertyName("instrument")]
	public string InstrumentId { get; set; }
	[JsonPropertyName("price")]
	public double Price { get; set; }
	[JsonPropertyName("openTime")]
	public DateTime OpenTime { get; set; }
	[JsonPropertyName("initialUnits")]
	public double InitialUnits { get; set; }
	[JsonPropertyName("currentUnits")]
	public double CurrentUnits { get; set; }
	[JsonPropertyName("realizedPL")]
	public double RealizedPL { get; set; }
	[JsonPropertyName("unrealizedPL")]
	public double UnrealizedPL { get; set; }
	[JsonPropertyName("financing")]
	public double Financing { get; set; }
	[JsonPropertyName("state")]
	public string State { get; set; }
}
