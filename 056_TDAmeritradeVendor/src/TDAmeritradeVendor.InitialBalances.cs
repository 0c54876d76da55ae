/*
 * Turns one initial-balances record from the REST API into a fixed list of additional-info items.
 * Each item pairs one balance field with an Id and a localized name key taken from Strings, and
 * has a SortIndex and the group given by Strings.Balances_Group(). The method is static, reads
 * nothing but its argument and returns a new array on each call. Display order comes from the
 * running counter that numbers the entries in the order they are written.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace TDAmeritradeVendor
{
	public sealed partial class TDAmeritradeVendor: Vendor
	{
		/// <summary>
		/// Returns 33 items, one per listed balance field of q, with SortIndex values running 0
		/// through 32. All but one are typed as Double and carry the raw numeric field as Value.
		/// The exception is the in-call flag, which is stored as a string. Only cash balance, cash
		/// available, liquidation value and account value set FormatingType to NumberWithSeparator,
		/// and the rest keep the item's default formatting. The Id of each item comes from Strings,
		/// so a caller that looks items up by Id depends on those strings staying stable.
		/// </summary>
		static IEnumerable<AdditionalInfoItem> CreateInitialBalancesInfo(RestApi.InitialBalances q)
		{
			// Running sort position shared by every entry below. The postfix increment hands out
			// the current value and then advances it, so the first entry (accrued interest) gets
			// 0, the second gets 1, and the last (account value) gets 32. C# evaluates array
			// initializer elements left to right, so the indices always match the written order.
			// Moving a line therefore changes where it sorts, and inserting a line shifts every
			// entry after it up by one.
			int r = 0;
			// Each entry repeats the same shape: Id, NameKey built through loc.key, DataType,
			// Value from q, SortIndex and GroupInfo. A new field can follow that pattern and take
			// its position from r like the others. Its DataType should match the kind of value
			// stored, since the in-call entry below shows that a non-numeric value is converted
			// and typed as String rather than Double. Nothing here checks q or its fields, so any
			// value in the record is passed through unchanged, including zeros.
			return new AdditionalInfoItem[]
			{
				new() { Id = Strings.Accrued_Interest_Id(), NameKey = loc.key(Strings.Accrued_Interest_Name()), DataType = ComparingType.Double, Value = q.accruedInterest, SortIndex = r++, GroupInfo = Strings.Balances_Group() },
				new() { Id = Strings.Available_Funds_for_Trading_Id(), NameKey = loc.key(Strings.Available_Funds_for_Trading_Name()), DataType = ComparingType.Double, Value = q.availableFundsNonMarginableTrade, SortIndex = r++, GroupInfo = Strings.Balances_Group() },
				new() { Id = Strings.Bond_Value_Id(), NameKey = loc.key(Strings.Bond_Value_Name()), DataType = ComparingType.Double, Value = q.bondValue, SortIndex = r++, GroupInfo = Strings.Balances_Group() },
				new() { Id = Strings.Buying_Power_Id(), NameKey = loc.key(Strings.Buying_Power_Name()), DataType = ComparingType.Double, Value = q.buyingPower, SortIndex = r++, GroupInfo = Strings.Balances_Group() },
				new() { Id = Strings.Cash_Balance_Id(), NameKey = loc.key(Strings.Cash_Balance_Name()), DataType = ComparingType.Double, Value = q.cashBalance, FormatingType = AdditionalInfoItemFormatingType.NumberWithSeparator, SortIndex = r++, GroupInfo = Strings.Balances_Group() },
				new() { Id = Strings.Cash_Available_Id(), NameKey = loc.key(Strings.Cash_Available_Name()), DataType = ComparingType.Double, Value = q.cashAvailableForTrading, FormatingType = AdditionalInfoItemFormatingType.NumberWithSeparator, SortIndex = r++, GroupInfo = Strings.Balances_Group() },
				new() { Id = Strings.Cash_Receipts_Id(), NameKey = loc.key(Strings.Cash_Receipts_Name()), DataType = ComparingType.Double, Value = q.cashReceipts, SortIndex = r++, GroupInfo = Strings.Balances_Group() },
				new() { Id = Strings.Day_Trading_Buying_Power_Id(), NameKey = loc.key(Strings.Day_Trading_Buying_Power_Name()), DataType = ComparingType.Double, Value = q.dayTradingBuyingPower, SortIndex = r++, GroupInfo = Strings.Balances_Group() },
				new() { Id = Strings.Day_Trading_Call_Id(), NameKey = loc.key(Strings.Day_Trading_Call_Name()), DataType = ComparingType.Double, Value = q.dayTradingBuyingPowerCall, SortIndex = r++, GroupInfo = Strings.Balances_Group() },
				new() { Id = Strings.Day_Trading_Equity_Call_Id(), NameKey = loc.key(Strings.Day_Trading_Equity_Call_Name()), DataType = ComparingType.Double, Value = q.dayTradingEquityCall, SortIndex = r++, GroupInfo = Strings.Balances_Group() },
				new() { Id = Strings.Equity_Id(), NameKey = loc.key(Strings.Equity_Name()), DataType = ComparingType.Double, Value = q.equity, SortIndex = r++, GroupInfo = Strings.Balances_Group() },
				new() { Id = Strings.Equity_Percentage_Id(), NameKey = loc.key(Strings.Equity_Percentage_Name()), DataType = ComparingType.Double, Value = q.equityPercentage, SortIndex = r++, GroupInfo = Strings.Balances_Group() },
				new() { Id = Strings.Liquidation_Value_Id(), NameKey = loc.key(Strings.Liquidation_Value_Name()), DataType = ComparingType.Double, Value = q.liquidationValue, FormatingType = AdditionalInfoItemFormatingType.NumberWithSeparator, SortIndex = r++, GroupInfo = Strings.Balances_Group() },
				new() { Id = Strings.Long_Margin_Value_Id(), NameKey = loc.key(Strings.Long_Margin_Value_Name()), DataType = ComparingType.Double, Value = q.longMarginValue, SortIndex = r++, GroupInfo = Strings.Balances_Group() },
				new() { Id = Strings.Long_Option_Value_Id(), NameKey = loc.key(Strings.Long_Option_Value_Name()), DataType = ComparingType.Double, Value = q.longOptionMarketValue, SortIndex = r++, GroupInfo = Strings.Balances_Group() },
				new() { Id = Strings.Long_Stock_Value_Id(), NameKey = loc.key(Strings.Long_Stock_Value_Name()), DataType = ComparingType.Double, Value = q.longStockValue, SortIndex = r++, GroupInfo = Strings.Balances_Group() },
				new() { Id = Strings.Maintenance_Call_Id(), NameKey = loc.key(Strings.Maintenance_Call_Name()), DataType = ComparingType.Double, Value = q.maintenanceCall, SortIndex = r++, GroupInfo = Strings.Balances_Group() },
				new() { Id = Strings.Maintenance_Requirement_Id(), NameKey = loc.key(Strings.Maintenance_Requirement_Name()), DataType = ComparingType.Double, Value = q.maintenanceRequirement, SortIndex = r++, GroupInfo = Strings.Balances_Group() },
				new() { Id = Strings.Margin_Id(), NameKey = loc.key(Strings.Margin_Name()), DataType = ComparingType.Double, Value = q.margin, SortIndex = r++, GroupInfo = Strings.Balances_Group() },
				new() { Id = Strings.Margin_Equity_Id(), NameKey = loc.key(Strings.Margin_Equity_Name()), DataType = ComparingType.Double, Value = q.marginEquity, SortIndex = r++, GroupInfo = Strings.Balances_Group() },
				new() { Id = Strings.Money_Market_Fund_Id(), NameKey = loc.key(Strings.Money_Market_Fund_Name()), DataType = ComparingType.Double, Value = q.moneyMarketFund, SortIndex = r++, GroupInfo = Strings.Balances_Group() },
				new() { Id = Strings.Mutual_Fund_Value_Id(), NameKey = loc.key(Strings.Mutual_Fund_Value_Name()), DataType = ComparingType.Double, Value = q.mutualFundValue, SortIndex = r++, GroupInfo = Strings.Balances_Group() },
				new() { Id = Strings.Reg_T_Call_Id(), NameKey = loc.key(Strings.Reg_T_Call_Name()), DataType = ComparingType.Double, Value = q.regTCall, SortIndex = r++, GroupInfo = Strings.Balances_Group() },
				new() { Id = Strings.Short_Margin_Value_Id(), NameKey = loc.key(Strings.Short_Margin_Value_Name()), DataType = ComparingType.Double, Value = q.shortMarginValue, SortIndex = r++, GroupInfo = Strings.Balances_Group() },
				new() { Id = Strings.Short_Option_Value_Id(), NameKey = loc.key(Strings.Short_Option_Value_Name()), DataType = ComparingType.Double, Value = q.shortOptionMarketValue, SortIndex = r++, GroupInfo = Strings.Balances_Group() },
				new() { Id = Strings.Short_Stock_Value_Id(), NameKey = loc.key(Strings.Short_Stock_Value_Name()), DataType = ComparingType.Double, Value = q.shortStockValue, SortIndex = r++, GroupInfo = Strings.Balances_Group() },
				new() { Id = Strings.Total_Cash_Id(), NameKey = loc.key(Strings.Total_Cash_Name()), DataType = ComparingType.Double, Value = q.totalCash, SortIndex = r++, GroupInfo = Strings.Balances_Group() },
				new() { Id = Strings.Is_In_Call_Id(), NameKey = loc.key(Strings.Is_In_Call_Name()), DataType = ComparingType.String, Value = q.isInCall.ToString(), SortIndex = r++, GroupInfo = Strings.Balances_Group() },
				new() { Id = Strings.Unsettled_Cash_Id(), NameKey = loc.key(Strings.Unsettled_Cash_Name()), DataType = ComparingType.Double, Value = q.unsettledCash, SortIndex = r++, GroupInfo = Strings.Balances_Group() },
				new() { Id = Strings.Pending_Deposits_Id(), NameKey = loc.key(Strings.Pending_Deposits_Name()), DataType = ComparingType.Double, Value = q.pendingDeposits, SortIndex = r++, GroupInfo = Strings.Balances_Group() },
				new() { Id = Strings.Margin_Balance_Id(), NameKey = loc.key(Strings.Margin_Balance_Name()), DataType = ComparingType.Double, Value = q.marginBalance, SortIndex = r++, GroupInfo = Strings.Balances_Group() },
				new() { Id = Strings.Short_Balance_Id(), NameKey = loc.key(Strings.Short_Balance_Name()), DataType = ComparingType.Double, Value = q.shortBalance, SortIndex = r++, GroupInfo = Strings.Balances_Group() },
				new() { Id = Strings.Account_Value_Id(), NameKey = loc.key(Strings.Account_Value_Name()), DataType = ComparingType.Double, Value = q.accountValue, FormatingType = AdditionalInfoItemFormatingType.NumberWithSeparator, SortIndex = r++, GroupInfo = Strings.Balances_Group() },
			};
		}
	}
}
