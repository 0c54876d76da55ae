/*
 * Maps an account's wallet summary from JSON: the account type, the loan-to-value ratio and the
 * total equity, wallet, margin and available balances. The summary also carries per-coin entries.
 * The totals are nullable and stay null when the payload omits them.
 */
using System.Text.Json.Serialization;

namespace BybitV5API.API.Models;

public class BybitWalletBalance
{
	[JsonPropertyName("accountType")]
	public BybitAccountType? AccountType { get; set; }

	[JsonPropertyName("accountLTV")]
	public double? AccountLTV { get; set; }

	[JsonPropertyName("totalEquity")]
	public double? TotalEquity { get; set; }

	[JsonPropertyName("totalWalletBalance")]
	public double? TotalWalletBalance { get; set; }

	[JsonPropertyName("totalMarginBalance")]
	public double? TotalMarginBalance { get; set; }

	[JsonPropertyName("totalAvailableBalance")]
	public double? TotalAvailableBalance { get; set; }

	/// <summary>
	/// Per-coin balances bound from the "coin" array; the property is null if the payload has no
	/// such array.
	/// </summary>
	[JsonPropertyName("coin")]
	public BybitWalletCoinBalance[] Coins { get; set; }
}
