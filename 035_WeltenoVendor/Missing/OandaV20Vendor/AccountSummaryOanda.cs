using System.Text.Json.Serialization;

namespace OandaV20Vendor.OandaAPIWrapper.DataTypes;

/// <summary>
/// The account summary (and, through AccountDetails, the account details). Written from OandaV20Vendor's and
/// OandaV20Utils' callers.
/// </summary>
internal class AccountSummaryOanda
{
	[JsonPropertyName("id")]
	public string Id { get; set; }
	[JsonPropertyName("alias")]
	public string Name { get; set; }
	[JsonPropertyName("currency")]
	public string Currency { get; set; }
	[JsonPropertyName("balance")]
	public double Balance { get; set; }
	[JsonPropertyName("hedgingEnabled")]
	public bool AllowHedging { get; set; }
	[JsonPropertyName("lastTransactionID")]
	public long LastTransactionId { get; set; }
	[JsonPropertyName("unrealizedPL")]
	public double UnrealizedPL { get; set; }
	[JsonPropertyName("NAV")]
	public double NetAssetValue { get; set; }
	[JsonPropertyName("marginUsed")]
	public double MarginUsed { get; set; }
	[JsonPropertyName("marginAvailable")]
	public double MarginAvailable { get; set; }
	[JsonPropertyName("marginRate")]
	public double MarginRate { get; set; }
	[JsonPropertyName("openTradeCount")]
	public int OpenTradeCount { get; set; }
	[JsonPropertyName("pendingOrderCount")]
	public int PendingOrderCount { get; set; }
}
