// Stands in for an absent holder of 056_TDAmeritradeVendor (its data is not in the repository). Every member
// returns a marker made from its own name; no text is guessed.
namespace TDAmeritradeVendor
{
    internal static class Constants
    {
        internal const string AssetTypeBond = "{AssetTypeBond}";
        internal const string AssetTypeEquity = "{AssetTypeEquity}";
        internal const string AssetTypeExchangeTradedFund = "{AssetTypeExchangeTradedFund}";
        internal const string AssetTypeForexMonthcode = "{AssetTypeForexMonthcode}";
        internal const string AssetTypeFuture = "{AssetTypeFuture}";
        internal const string AssetTypeFutureOption = "{AssetTypeFutureOption}";
        internal const string AssetTypeIndex = "{AssetTypeIndex}";
        internal const string AssetTypeOption = "{AssetTypeOption}";
        internal const string Confirmation_Rule = "{Confirmation_Rule}";
        internal const string Currency = "{Currency}";
        internal const string CurrentAccountBalances = "{CurrentAccountBalances}";
        internal const string LoadedStatus = "{LoadedStatus}";
        internal const string MarginRule = "{MarginRule}";
        internal const string OCO_Rule = "{OCO_Rule}";
        internal const string OTO_Rule = "{OTO_Rule}";
        internal const string OrderStrategyType_SINGLE = "{OrderStrategyType_SINGLE}";
        internal const string OrderTypeLimit = "{OrderTypeLimit}";
        internal const string OrderTypeMarket = "{OrderTypeMarket}";
        internal const string OrderTypeStop = "{OrderTypeStop}";
        internal const string PositionIdSeparator = "{PositionIdSeparator}";
        internal const string ProjectedAccountBalances = "{ProjectedAccountBalances}";
        internal const string PutCallPut = "{PutCallPut}";
        internal const string Session_NORMAL = "{Session_NORMAL}";
        internal const string SkippingOrderWarning = "{SkippingOrderWarning}";
        internal const string SymbolNotFoundError = "{SymbolNotFoundError}";
        internal const string UnsupportedOrderTypeError = "{UnsupportedOrderTypeError}";
    }
}
