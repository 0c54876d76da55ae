// Stands in for an absent holder of 056_TDAmeritradeVendor (its data is not in the repository). Every member
// returns a marker made from its own name; no text is guessed.
namespace TDAmeritradeVendor
{
    internal static class Strings
    {
        internal static string Account_Value_Id() => "{Account_Value_Id}";
        internal static string Account_Value_Name() => "{Account_Value_Name}";
        internal static string Accrued_Interest_Id() => "{Accrued_Interest_Id}";
        internal static string Accrued_Interest_Name() => "{Accrued_Interest_Name}";
        internal static string Available_Funds_for_Trading_Id() => "{Available_Funds_for_Trading_Id}";
        internal static string Available_Funds_for_Trading_Name() => "{Available_Funds_for_Trading_Name}";
        internal static string Balances_Group() => "{Balances_Group}";
        internal static string Bond_Value_Id() => "{Bond_Value_Id}";
        internal static string Bond_Value_Name() => "{Bond_Value_Name}";
        internal static string Buying_Power_Id() => "{Buying_Power_Id}";
        internal static string Buying_Power_Name() => "{Buying_Power_Name}";
        internal static string Cash_Available_Id() => "{Cash_Available_Id}";
        internal static string Cash_Available_Name() => "{Cash_Available_Name}";
        internal static string Cash_Balance_Id() => "{Cash_Balance_Id}";
        internal static string Cash_Balance_Name() => "{Cash_Balance_Name}";
        internal static string Cash_Receipts_Id() => "{Cash_Receipts_Id}";
        internal static string Cash_Receipts_Name() => "{Cash_Receipts_Name}";
        internal static string Day_Trading_Buying_Power_Id() => "{Day_Trading_Buying_Power_Id}";
        internal static string Day_Trading_Buying_Power_Name() => "{Day_Trading_Buying_Power_Name}";
        internal static string Day_Trading_Call_Id() => "{Day_Trading_Call_Id}";
        internal static string Day_Trading_Call_Name() => "{Day_Trading_Call_Name}";
        internal static string Day_Trading_Equity_Call_Id() => "{Day_Trading_Equity_Call_Id}";
        internal static string Day_Trading_Equity_Call_Name() => "{Day_Trading_Equity_Call_Name}";
        internal static string Equity_Id() => "{Equity_Id}";
        internal static string Equity_Name() => "{Equity_Name}";
        internal static string Equity_Percentage_Id() => "{Equity_Percentage_Id}";
        internal static string Equity_Percentage_Name() => "{Equity_Percentage_Name}";
        internal static string Is_In_Call_Id() => "{Is_In_Call_Id}";
        internal static string Is_In_Call_Name() => "{Is_In_Call_Name}";
        internal static string Liquidation_Value_Id() => "{Liquidation_Value_Id}";
        internal static string Liquidation_Value_Name() => "{Liquidation_Value_Name}";
        internal static string Long_Margin_Value_Id() => "{Long_Margin_Value_Id}";
        internal static string Long_Margin_Value_Name() => "{Long_Margin_Value_Name}";
        internal static string Long_Option_Value_Id() => "{Long_Option_Value_Id}";
        internal static string Long_Option_Value_Name() => "{Long_Option_Value_Name}";
        internal static string Long_Stock_Value_Id() => "{Long_Stock_Value_Id}";
        internal static string Long_Stock_Value_Name() => "{Long_Stock_Value_Name}";
        internal static string Maintenance_Call_Id() => "{Maintenance_Call_Id}";
        internal static string Maintenance_Call_Name() => "{Maintenance_Call_Name}";
        internal static string Maintenance_Requirement_Id() => "{Maintenance_Requirement_Id}";
        internal static string Maintenance_Requirement_Name() => "{Maintenance_Requirement_Name}";
        internal static string Margin_Balance_Id() => "{Margin_Balance_Id}";
        internal static string Margin_Balance_Name() => "{Margin_Balance_Name}";
        internal static string Margin_Equity_Id() => "{Margin_Equity_Id}";
        internal static string Margin_Equity_Name() => "{Margin_Equity_Name}";
        internal static string Margin_Id() => "{Margin_Id}";
        internal static string Margin_Name() => "{Margin_Name}";
        internal static string Money_Market_Fund_Id() => "{Money_Market_Fund_Id}";
        internal static string Money_Market_Fund_Name() => "{Money_Market_Fund_Name}";
        internal static string Mutual_Fund_Value_Id() => "{Mutual_Fund_Value_Id}";
        internal static string Mutual_Fund_Value_Name() => "{Mutual_Fund_Value_Name}";
        internal static string Pending_Deposits_Id() => "{Pending_Deposits_Id}";
        internal static string Pending_Deposits_Name() => "{Pending_Deposits_Name}";
        internal static string Reg_T_Call_Id() => "{Reg_T_Call_Id}";
        internal static string Reg_T_Call_Name() => "{Reg_T_Call_Name}";
        internal static string Short_Balance_Id() => "{Short_Balance_Id}";
        internal static string Short_Balance_Name() => "{Short_Balance_Name}";
        internal static string Short_Margin_Value_Id() => "{Short_Margin_Value_Id}";
        internal static string Short_Margin_Value_Name() => "{Short_Margin_Value_Name}";
        internal static string Short_Option_Value_Id() => "{Short_Option_Value_Id}";
        internal static string Short_Option_Value_Name() => "{Short_Option_Value_Name}";
        internal static string Short_Stock_Value_Id() => "{Short_Stock_Value_Id}";
        internal static string Short_Stock_Value_Name() => "{Short_Stock_Value_Name}";
        internal static string Total_Cash_Id() => "{Total_Cash_Id}";
        internal static string Total_Cash_Name() => "{Total_Cash_Name}";
        internal static string Unsettled_Cash_Id() => "{Unsettled_Cash_Id}";
        internal static string Unsettled_Cash_Name() => "{Unsettled_Cash_Name}";
    }
}
