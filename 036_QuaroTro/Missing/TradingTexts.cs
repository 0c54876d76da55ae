// The trading integration's absent resource texts (class text) and the vendor's additional-info keys (QuaroTro.Vendor_*),
// written from their names. The order-type and order-setting keys are the ids the part's order types carry.
using QuaroTro.API;
using TradingPlatform.BusinessLayer;

namespace QuaroTro
{
    internal static class text
    {
        internal const string AccountDeposit_NotifyUserAboutAccountDeposit_Deposit = "Deposit";
        internal const string QuavaBexIntegration_AdditionalInfo_Leverage = "Leverage";
        internal const string QuavaBexIntegration_BalanceHistoryTypeNotSet = "Balance history type is not set";
        internal const string QuavaBexIntegration_CancelOrder_Operation_not_supported = "Operation is not supported";
        internal const string QuavaBexIntegration_CancelOrder_Symbol_not_exist = "Symbol does not exist: ";
        internal const string QuavaBexIntegration_Connect_Connection_canceled = "Connection canceled";
        internal const string QuavaBexIntegration_Connect_Cross = "cross";
        internal const string QuavaBexIntegration_Error_happened_during_initial_leverage_change = "Error happened during initial leverage change";
        internal const string QuavaBexIntegration_GenerateReport_AccountId = "Account id";
        internal const string QuavaBexIntegration_GenerateReport_Amount = "Amount";
        internal const string QuavaBexIntegration_GenerateReport_Id = "Id";
        internal const string QuavaBexIntegration_GenerateReport_OpsId2 = "Operation id";
        internal const string QuavaBexIntegration_GenerateReport_Reason = "Reason";
        internal const string QuavaBexIntegration_GenerateReport_ShardId = "Shard id";
        internal const string QuavaBexIntegration_GenerateReport_Time = "Time";
        internal const string QuavaBexIntegration_GenerateReport_TxHash = "Transaction hash";
        internal const string QuavaBexIntegration_GenerateReport_Wallet = "Wallet";
        internal const string QuavaBexIntegration_GetReportsMetaData_Balance_History = "Balance history";
        internal const string QuavaBexIntegration_GetReportsMetaData_Fees_History = "Fees history";
        internal const string QuavaBexIntegration_GetReportsMetaData_Points_History = "Points history";
        internal const string QuavaBexIntegration_GetReportsMetaData_Transfer_History = "Transfer history";
        internal const string QuavaBexIntegration_GetReportsMetaData_Withdrawal_History = "Withdrawal history";
        internal const string QuavaBexIntegration_GetRules_Balance_Combined_USD = "Balance combined USD";
        internal const string QuavaBexIntegration_GetRules_Balance_Combined_USDT = "Balance combined USDT";
        internal const string QuavaBexIntegration_GetRules_Create_Account_For_Every_Asset = "Create account for every asset";
        internal const string QuavaBexIntegration_GetRules_Create_Only_Trading_Account = "Create only trading account";
        internal const string QuavaBexIntegration_GetRules_One_Account_Per_Session = "One account per session";
        internal const string QuavaBexIntegration_GetRules_One_Dynamic_Account_Per_Login = "One dynamic account per login";
        internal const string QuavaBexIntegration_GetRules_One_Trading_Account_Per_Profile = "One trading account per profile";
        internal const string QuavaBexIntegration_GetRules_User_Can_Select_Leverage = "User can select leverage";
        internal const string QuavaBexIntegration_GetRules_User_Must_Choose_Currency = "User must choose currency";
        internal const string QuavaBexIntegration_Leverages = "Leverages";
        internal const string QuavaBexIntegration_ModifyOrder_ClosingOrderWrongQuantity = "Wrong quantity of the closing order: ";
        internal const string QuavaBexIntegration_ModifyOrder_Operation_not_supported = "Operation is not supported";
        internal const string QuavaBexIntegration_ModifyOrder_Order_not_exist = "Order does not exist: ";
        internal const string QuavaBexIntegration_ModifyOrder_Position_not_exist = "Position does not exist: ";
        internal const string QuavaBexIntegration_ModifyOrder_Symbol_not_exist = "Symbol does not exist: ";
        internal const string QuavaBexIntegration_NotSupportedOrderCombination = "Not supported order combination";
        internal const string QuavaBexIntegration_NotSupportsWithSLTP = "Stop loss and take profit are not supported with this order";
        internal const string QuavaBexIntegration_OnAccountBalanceUpdate_Your_account_balance_by_symbol_id__0__increased_on__1_ = "Your account balance by symbol id {0} increased on {1}";
        internal const string QuavaBexIntegration_OperationNotSupported = "Operation is not supported";
        internal const string QuavaBexIntegration_OrderType_Close = "Close";
        internal const string QuavaBexIntegration_PlaceOrderInternal_Symbol_not_exist = "Symbol does not exist: ";
        internal const string QuavaBexIntegration_SystemDateTimeSeverTimePeriod = "Server time period";
        internal const string QuavaBexIntegration_SystemDateTimeUTCPeriod = "UTC time period";
        internal const string QuavaBexIntegration_SystemTimePeriodNotExistsError = "The server time period is not set";
        internal const string QuavaBexIntegration_UTCTimePeriodNotExistsError = "The UTC time period is not set";
        internal const string QuavaBexYAcTIntegration_Archived = "QuavaBex";
        internal const string QuavaBex_ClosingOrderNoPositionSizeWarning = "The position size is unknown: ";
        internal const string OrderType_Limit = OrderType.Limit;
        internal const string OrderType_Stop = OrderType.Stop;
        internal const string OrderType_StopLimit = OrderType.StopLimit;
        internal const string OrderType_StopLoss = QuavaBexStopLossOrderType.StopLossName;
        internal const string OrderType_StopLossLimit = QuavaBexStopLossLimitOrderType.StopLossLimitName;
        internal const string OrderType_TakeProfit = QuavaBexTakeProfitOrderType.TakeProfitName;
        internal const string OrderType_TakeProfitLimit = QuavaBexTakeProfitLimitOrderType.TakeProfitLimitName;
        internal const string QuavaBexIntegration_PlaceOrder_Comment = QuavaBexOrderSettings.CommentName;
        internal const string QuavaBexIntegration_PlaceOrder_PostOnly = QuavaBexOrderSettings.PostOnlyName;
    }

    public partial class QuaroTro
    {
        internal const string Vendor_AccountLeverage = "Account leverage";
        internal const string Vendor_AccountMargin = "Account margin";
        internal const string Vendor_CurrentTotalVolume = "Current total volume";
        internal const string Vendor_CurrentUnrealizedPnl = "Current unrealized PnL";
        internal const string Vendor_Health = "Health";
        internal const string Vendor_Margin = "#20.Margin";
        internal const string Vendor_OpenOrdersCount = "Open orders count";
        internal const string Vendor_OpenPositionsCount = "Open positions count";
        internal const string Vendor_Performance = "#40.Performance";
        internal const string Vendor_ProfileType = "ProfileType";
        internal const string Vendor_ProfileTypeName = "Profile type";
        internal const string Vendor_Risk = "#10.Risk";
        internal const string Vendor_Status = "Status";
        internal const string Vendor_TotalNotional = "Total notional";
        internal const string Vendor_TotalOrderMargin = "Total order margin";
        internal const string Vendor_TotalPositionMargin = "Total position margin";
    }
}
