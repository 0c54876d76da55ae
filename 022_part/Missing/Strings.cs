namespace BinanceVendor;

/// <summary>
/// Stands in for the futures trading vendor's hidden text table (Strings.Text), absent from the sources. Nothing is
/// decoded: each accessor returns a marker made from its own name.
/// </summary>
internal static class Strings
{
    internal static class Text
    {
        public static string BinanceCoinF() => "{BinanceCoinF}";

        public static string CONDITIONAL() => "{CONDITIONAL}";

        public static string CancelMultipleOrders() => "{CancelMultipleOrders}";

        public static string CancelOrderbyPrice() => "{CancelOrderbyPrice}";

        public static string Cancelled() => "{Cancelled}";

        public static string ChangeExpirationTypes() => "{ChangeExpirationTypes}";

        public static string ChangeExpirationTypesForOrderType() => "{ChangeExpirationTypesForOrderType}";

        public static string ChangeMultiAssetsMargin() => "{ChangeMultiAssetsMargin}";

        public static string ClosingOrders() => "{ClosingOrders}";

        public static string ClosingOrdersForOrderType() => "{ClosingOrdersForOrderType}";

        public static string Comma() => "{Comma}";

        public static string CrossMarginBalance() => "{CrossMarginBalance}";

        public static string CrossMarginUsed() => "{CrossMarginUsed}";

        public static string Double2Format() => "{Double2Format}";

        public static string EndTime() => "{EndTime}";

        public static string FILLED() => "{FILLED}";

        public static string GetAccountMovements() => "{GetAccountMovements}";

        public static string GetCommissionHistory() => "{GetCommissionHistory}";

        public static string GetTradeHistory() => "{GetTradeHistory}";

        public static string GettingAssetIndices() => "{GettingAssetIndices}";

        public static string GettingLeverageInfo() => "{GettingLeverageInfo}";

        public static string GettingMultiAssetsMargin() => "{GettingMultiAssetsMargin}";

        public static string GettingOpenedPositions() => "{GettingOpenedPositions}";

        public static string GettingPositionMode() => "{GettingPositionMode}";

        public static string GettingSymbolsConfiguration() => "{GettingSymbolsConfiguration}";

        public static string IsSetSuccessfully() => "{IsSetSuccessfully}";

        public static string Leverage() => "{Leverage}";

        public static string LeverageChanged() => "{LeverageChanged}";

        public static string LeverageSymbolLabel() => "{LeverageSymbolLabel}";

        public static string Limit() => "{Limit}";

        public static string ListenKeyExpired() => "{ListenKeyExpired}";

        public static string LocalizationGroup() => "{LocalizationGroup}";

        public static string MarginCall() => "{MarginCall}";

        public static string MarginCallReceived() => "{MarginCallReceived}";

        public static string MarginModeChanged() => "{MarginModeChanged}";

        public static string MarginModeSymbolLabel() => "{MarginModeSymbolLabel}";

        public static string Market() => "{Market}";

        public static string MarketIfTouched() => "{MarketIfTouched}";

        public static string MultiAssets() => "{MultiAssets}";

        public static string New() => "{New}";

        public static string NotAvailable() => "{NotAvailable}";

        public static string OrderMargin() => "{OrderMargin}";

        public static string PeriodX() => "{PeriodX}";

        public static string Positions() => "{Positions}";

        public static string ReplaceOrder() => "{ReplaceOrder}";

        public static string STOP_MARKET() => "{STOP_MARKET}";

        public static string SingleAsset() => "{SingleAsset}";

        public static string StartTime() => "{StartTime}";

        public static string StopLimit() => "{StopLimit}";

        public static string Symbol() => "{Symbol}";

        public static string SymbolPrefix() => "{SymbolPrefix}";

        public static string SymbolSeparator() => "{SymbolSeparator}";

        public static string SymbolSuffix() => "{SymbolSuffix}";

        public static string TAKE_PROFIT_MARKET() => "{TAKE_PROFIT_MARKET}";

        public static string TakeProfitAndStop() => "{TakeProfitAndStop}";

        public static string TheClientDoesntImplementIBinanceFuturesTradingClient() => "{TheClientDoesntImplementIBinanceFuturesTradingClient}";

        public static string TotalMarginUsed() => "{TotalMarginUsed}";

        public static string TotalMarginUsedPercent() => "{TotalMarginUsedPercent}";

        public static string TrailingStop() => "{TrailingStop}";

        public static string USER() => "{USER}";

        public static string UnrealizedProfitLoss() => "{UnrealizedProfitLoss}";

        public static string ValueSeparator() => "{ValueSeparator}";
    }
}
