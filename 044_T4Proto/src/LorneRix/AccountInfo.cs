/*
 * Keeps a running snapshot of one trading account built from three message kinds: account details
 * (settings, limits and flags), account updates (balance, margin and timing figures) and profit
 * messages (unrealised P/L). Each Update overload overwrites only the fields its message carries
 * and then recomputes AvailableBalance from the combined state. The recompute reads fields owned
 * by different overloads, so its result depends on which messages have already arrived. For
 * example, before any details message UsePlForMargin is false and P/L is left out. Enum values are
 * kept as the strings GetDescription returns.
 */
using System;
using LorneRix;
using T4Proto.V1.Account;
using TradingPlatform.BusinessLayer;

namespace LorneRix;

internal class AccountInfo
{
	public string Id { get; private set; }

	public string Name { get; private set; }

	public double Balance { get; private set; }

	public double AvailableBalance { get; private set; }

	public double AlertingMargin { get; private set; }

	public DateTime AlertingTime { get; private set; }

	public double BaseMargin { get; private set; }

	public double DayMargin { get; private set; }

	public double FeesAndCommissions { get; private set; }

	public double FilledDelta { get; private set; }

	public double FullMargin { get; private set; }

	public double ImportedNetLiq { get; private set; }

	public DateTime ImportedNetLiqDate { get; private set; }

	public double LongMp { get; private set; }

	public double Margin { get; private set; }

	public DateTime MarginTime { get; private set; }

	public double Mp { get; private set; }

	public double OvernightUpl { get; private set; }

	public double Premium { get; private set; }

	public double PreTradeMargin { get; private set; }

	public double PrevImportedNetLiq { get; private set; }

	public DateTime PrevImportedNetLiqDate { get; private set; }

	public double PrevMargin { get; private set; }

	public double Rpl { get; private set; }

	public double Upl { get; private set; }

	public double ShortMp { get; private set; }

	public string Status { get; private set; }

	public bool UsePlForMargin { get; private set; }

	public int WideMarket { get; private set; }

	public string ActiveTimeStart { get; private set; }

	public string ActiveTimeStop { get; private set; }

	public double DayLossLimit { get; private set; }

	public double DayLossLimitPc { get; private set; }

	public bool Deleted { get; private set; }

	public string DisplayName { get; private set; }

	public string Enabled { get; private set; }

	public string Firm { get; private set; }

	public string FirmId { get; private set; }

	public string GroupName { get; private set; }

	public double LossLimit { get; private set; }

	public double LossLimitPc { get; private set; }

	public double MarginPc { get; private set; }

	public string MarginType { get; private set; }

	public int MaxAccountPosition { get; private set; }

	public int MaxClipSize { get; private set; }

	public double MinBalance { get; private set; }

	public string Mode { get; private set; }

	public bool OptionsSettlement { get; private set; }

	public bool OrderRouting { get; private set; }

	public double OvernightMarginPc { get; private set; }

	public bool PlRollover { get; private set; }

	public bool PositionRollover { get; private set; }

	public bool PreTradeDisabled { get; private set; }

	public int PriceBanding { get; private set; }

	public string RiskDetails { get; private set; }

	public bool UsePremiumForMargin { get; private set; }

	public int WarningThresholdLossLimit { get; private set; }

	public int WarningThresholdMargin { get; private set; }

	public double WarningThresholdMinNetEquity { get; private set; }

	public int WarningThresholdPl { get; private set; }

	/// <summary>
	/// Applies account settings only; the balance, margin and P/L figures keep whatever the last
	/// AccountUpdate or AccountProfit set, or their defaults of zero if none has arrived yet.
	/// </summary>
	public void Update(AccountDetails details)
	{
		Id = details.AccountId;
		Name = details.AccountName;
		ActiveTimeStart = details.ActiveTimeStart;
		ActiveTimeStop = details.ActiveTimeStop;
		DayLossLimit = details.DayLossLimit;
		DayLossLimitPc = details.DayLossLimitPc;
		Deleted = details.Deleted;
		DisplayName = details.DisplayName;
		Enabled = EnumExtensions.GetDescription((Enum)details.Enabled);
		Firm = details.Firm;
		FirmId = details.FirmId;
		GroupName = details.GroupName;
		LossLimit = details.LossLimit;
		LossLimitPc = details.LossLimitPc;
		MarginPc = details.MarginPc;
		MarginType = EnumExtensions.GetDescription((Enum)details.MarginType);
		MaxAccountPosition = details.MaxAccountPosition;
		MaxClipSize = details.MaxClipSize;
		MinBalance = details.MinBalance;
		Mode = EnumExtensions.GetDescription((Enum)details.Mode);
		OptionsSettlement = details.OptionsSettlement;
		OrderRouting = details.OrderRouting;
		OvernightMarginPc = details.OvernightMarginPc;
		PlRollover = details.PlRollover;
		PositionRollover = details.PositionRollover;
		PreTradeDisabled = details.PreTradeDisabled;
		PriceBanding = details.PriceBanding;
		RiskDetails = details.RiskDetails;
		UsePlForMargin = details.UsePlForMargin;
		UsePremiumForMargin = details.UsePremiumForMargin;
		WarningThresholdLossLimit = details.WarningThresholdLossLimit;
		WarningThresholdMargin = details.WarningThresholdMargin;
		WarningThresholdMinNetEquity = details.WarningThresholdMinNetEquity;
		WarningThresholdPl = details.WarningThresholdPl;
		WideMarket = details.WideMarket;
		// Recomputed here because UsePlForMargin and UsePremiumForMargin, set just above, change
		// which terms enter the available balance even when no balance figure changed.
		RecalculateAvailableBalance();
	}

	/// <summary>
	/// Applies balance, margin and status figures; the flags that shape the available balance come
	/// from the last details message.
	/// </summary>
	public void Update(AccountUpdate update)
	{
		Balance = update.Balance;
		AlertingMargin = update.AlertingMargin;
		// Each timestamp field is converted through ValvatixTimeUtil before storing, so all four
		// DateTime properties hold the converted values.
		AlertingTime = ValvatixTimeUtil.ProtobufTimestampToUTC(update.AlertingTime);
		BaseMargin = update.BaseMargin;
		DayMargin = update.DayMargin;
		FeesAndCommissions = update.FeesAndCommissions;
		FilledDelta = update.FilledDelta;
		FullMargin = update.FullMargin;
		ImportedNetLiq = update.ImportedNetLiq;
		ImportedNetLiqDate = ValvatixTimeUtil.ProtobufTimestampToUTC(update.ImportedNetLiqDate);
		LongMp = update.LongMp;
		Margin = update.Margin;
		MarginTime = ValvatixTimeUtil.ProtobufTimestampToUTC(update.MarginTime);
		Mp = update.Mp;
		OvernightUpl = update.OvernightUpl;
		Premium = update.Premium;
		PreTradeMargin = update.PreTradeMargin;
		PrevImportedNetLiq = update.PrevImportedNetLiq;
		PrevImportedNetLiqDate = ValvatixTimeUtil.ProtobufTimestampToUTC(update.PrevImportedNetLiqDate);
		PrevMargin = update.PrevMargin;
		Rpl = update.Rpl;
		ShortMp = update.ShortMp;
		Status = EnumExtensions.GetDescription((Enum)update.Status);
		RecalculateAvailableBalance();
	}

	/// <summary>
	/// Only Upl changes, and it affects AvailableBalance only while UsePlForMargin is true, but the
	/// recompute runs every time regardless.
	/// </summary>
	public void Update(AccountProfit profit)
	{
		Upl = profit.Upl;
		RecalculateAvailableBalance();
	}

	/// <summary>
	/// Example: Balance 10000, Margin 2000, fees 50 gives 7950; with UsePlForMargin, Rpl 100 and
	/// Upl -300 gives 7750; with UsePremiumForMargin and Premium -200 gives 7550.
	/// </summary>
	private void RecalculateAvailableBalance()
	{
		double num = Balance - Margin - FeesAndCommissions;
		if (UsePlForMargin)
		{
			num += Rpl + Upl;
		}
		if (UsePremiumForMargin)
		{
			// Only a negative premium lowers the balance; a premium of 200 adds Math.Min(200, 0) =
			// 0, so a positive premium is never counted.
			num += Math.Min(Premium, 0.0);
		}
		AvailableBalance = num;
	}
}
