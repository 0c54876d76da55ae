/*
 * Per-coin wallet entry bound from JSON that exposes its coin as Id and an account type as
 * Category for trading-object use. Locked adds the spot-locked amount, the size of any negative
 * unrealised PnL, and the order and position initial margins, treating missing values as zero.
 * Available subtracts Locked from the wallet balance.
 */
using System;
using System.Text.Json.Serialization;

namespace BybitV5API.API.Models;

public class BybitWalletCoinBalance : IBybitTradingObject<BybitAccountType, string>
{
	[JsonPropertyName("coin")]
	public string Coin { get; set; }

	[JsonPropertyName("equity")]
	public double? Equity { get; set; }

	[JsonPropertyName("walletBalance")]
	public double? WalletBalance { get; set; }

	[JsonPropertyName("usdValue")]
	public double? UsdValue { get; set; }

	[JsonPropertyName("locked")]
	public double? SpotLockedBalance { get; set; }

	[JsonPropertyName("borrowAmount")]
	public double? BorrowAmount { get; set; }

	[JsonPropertyName("availableToBorrow")]
	public double? AvailableToBorrow { get; set; }

	[JsonPropertyName("unrealisedPnl")]
	public double? UnrealisedPnl { get; set; }

	[JsonPropertyName("totalOrderIM")]
	public double? TotalOrderInitialMargin { get; set; }

	[JsonPropertyName("totalPositionIM")]
	public double? TotalPositionInitialMargin { get; set; }

	[JsonPropertyName("totalPositionMM")]
	public double? TotalPositionMaintenanceMargin { get; set; }

	public string Id => Coin;

	public BybitAccountType Category { get; set; }

	public double Available
	{
		get
		{
			if (!WalletBalance.HasValue)
			{
				// With no wallet balance the result is 0 and Locked is not evaluated.
				return 0.0;
			}
			// Wallet 100 with Locked 50 gives 50; the result goes negative when Locked exceeds the
			// wallet balance.
			return WalletBalance.Value - Locked;
		}
	}

	public double Locked
	{
		get
		{
			double num = 0.0;
			if (SpotLockedBalance.HasValue)
			{
				num += SpotLockedBalance.Value;
			}
			// Only losses count as locked; a positive unrealised PnL adds nothing, so -5 adds 5
			// and +5 adds 0.
			if (UnrealisedPnl.HasValue && UnrealisedPnl.Value < 0.0)
			{
				num += Math.Abs(UnrealisedPnl.Value);
			}
			if (TotalOrderInitialMargin.HasValue)
			{
				num += TotalOrderInitialMargin.Value;
			}
			if (TotalPositionInitialMargin.HasValue)
			{
				num += TotalPositionInitialMargin.Value;
			}
			// Locked 10, PnL -5, order margin 20 and position margin 15 sum to 50; maintenance
			// margin is never included.
			return num;
		}
	}
}
