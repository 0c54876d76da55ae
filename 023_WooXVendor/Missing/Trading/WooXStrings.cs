namespace WooXVendor.API
{
    /// <summary>
    /// The trading vendor's string table (names of rules, settings, report columns, messages, order type ids, assets).
    /// Its texts are hidden in this part and not in the repository: each accessor returns a marker made from its own
    /// name (the order type ids too).
    /// </summary>
    internal static class WooXStrings
    {
        internal static string AccountModeChangedText() => "{AccountModeChangedText}";
        internal static string AccountModeChangedTitle() => "{AccountModeChangedTitle}";
        internal static string AccountModeInfoId() => "{AccountModeInfoId}";
        internal static string AccountModeSetting() => "{AccountModeSetting}";
        internal static string AccountModeTitle() => "{AccountModeTitle}";
        internal static string AccountSettingsGroup() => "{AccountSettingsGroup}";
        internal static string ActivationPrice() => "{ActivationPrice}";
        internal static string AssetHistoryErrorTitle() => "{AssetHistoryErrorTitle}";
        internal static string AssetHistoryReportName() => "{AssetHistoryReportName}";
        internal static string AutoCancel() => "{AutoCancel}";
        internal static string BtcAsset() => "{BtcAsset}";
        internal static string ColumnAmount() => "{ColumnAmount}";
        internal static string ColumnAppId() => "{ColumnAppId}";
        internal static string ColumnCreatedTime() => "{ColumnCreatedTime}";
        internal static string ColumnExternalId() => "{ColumnExternalId}";
        internal static string ColumnFeeAmount() => "{ColumnFeeAmount}";
        internal static string ColumnFeeToken() => "{ColumnFeeToken}";
        internal static string ColumnFromAppId() => "{ColumnFromAppId}";
        internal static string ColumnFromUser() => "{ColumnFromUser}";
        internal static string ColumnId() => "{ColumnId}";
        internal static string ColumnSource() => "{ColumnSource}";
        internal static string ColumnTarget() => "{ColumnTarget}";
        internal static string ColumnToAppId() => "{ColumnToAppId}";
        internal static string ColumnToUser() => "{ColumnToUser}";
        internal static string ColumnToken() => "{ColumnToken}";
        internal static string ColumnTxId() => "{ColumnTxId}";
        internal static string ColumnUpdatedTime() => "{ColumnUpdatedTime}";
        internal static string ConnectionCancelled() => "{ConnectionCancelled}";
        internal static string DefaultConnectionName() => "{DefaultConnectionName}";
        internal static string DefaultOrderTag() => "{DefaultOrderTag}";
        internal static string From() => "{From}";
        internal static string FuturesFeeChangedTitle() => "{FuturesFeeChangedTitle}";
        internal static string FuturesGroup() => "{FuturesGroup}";
        internal static string FuturesLeverageChangedText() => "{FuturesLeverageChangedText}";
        internal static string FuturesLeverageChangedTitle() => "{FuturesLeverageChangedTitle}";
        internal static string FuturesLeverageInfoId() => "{FuturesLeverageInfoId}";
        internal static string FuturesLeverageSetting() => "{FuturesLeverageSetting}";
        internal static string FuturesMakerFeeInfoId() => "{FuturesMakerFeeInfoId}";
        internal static string FuturesTakerFeeInfoId() => "{FuturesTakerFeeInfoId}";
        internal static string HistoryStatus() => "{HistoryStatus}";
        internal static string HistoryType() => "{HistoryType}";
        internal static string Iceberg() => "{Iceberg}";
        internal static string InternalTransfersErrorTitle() => "{InternalTransfersErrorTitle}";
        internal static string InternalTransfersReportName() => "{InternalTransfersReportName}";
        internal static string LeverageTitle() => "{LeverageTitle}";
        internal static string LimitOrderType() => "{LimitOrderType}";
        internal static string LocalizationCategory() => "{LocalizationCategory}";
        internal static string MakerFeeChangedText() => "{MakerFeeChangedText}";
        internal static string MakerFeeTitle() => "{MakerFeeTitle}";
        internal static string MarketOrderType() => "{MarketOrderType}";
        internal static string MessageSuffix() => "{MessageSuffix}";
        internal static string NoAskPrice() => "{NoAskPrice}";
        internal static string OrderTag() => "{OrderTag}";
        internal static string OrderTypeNotSupported() => "{OrderTypeNotSupported}";
        internal static string PositionModeChangedText() => "{PositionModeChangedText}";
        internal static string PositionModeChangedTitle() => "{PositionModeChangedTitle}";
        internal static string PositionModeInfoId() => "{PositionModeInfoId}";
        internal static string PositionModeSetting() => "{PositionModeSetting}";
        internal static string PositionModeTitle() => "{PositionModeTitle}";
        internal static string PostOnly() => "{PostOnly}";
        internal static string ReduceOnly() => "{ReduceOnly}";
        internal static string ReduceOnlyTitle() => "{ReduceOnlyTitle}";
        internal static string RootAlgoOrderIdKey() => "{RootAlgoOrderIdKey}";
        internal static string RuleName1() => "{RuleName1}";
        internal static string RuleName10() => "{RuleName10}";
        internal static string RuleName11() => "{RuleName11}";
        internal static string RuleName12() => "{RuleName12}";
        internal static string RuleName13() => "{RuleName13}";
        internal static string RuleName2() => "{RuleName2}";
        internal static string RuleName3() => "{RuleName3}";
        internal static string RuleName4() => "{RuleName4}";
        internal static string RuleName5() => "{RuleName5}";
        internal static string RuleName6() => "{RuleName6}";
        internal static string RuleName7() => "{RuleName7}";
        internal static string RuleName8() => "{RuleName8}";
        internal static string RuleName9() => "{RuleName9}";
        internal static string SpotFeeChangedTitle() => "{SpotFeeChangedTitle}";
        internal static string SpotGroup() => "{SpotGroup}";
        internal static string SpotLeverageChangedText() => "{SpotLeverageChangedText}";
        internal static string SpotLeverageChangedTitle() => "{SpotLeverageChangedTitle}";
        internal static string SpotLeverageInfoId() => "{SpotLeverageInfoId}";
        internal static string SpotLeverageSetting() => "{SpotLeverageSetting}";
        internal static string SpotMakerFeeInfoId() => "{SpotMakerFeeInfoId}";
        internal static string SpotTakerFeeInfoId() => "{SpotTakerFeeInfoId}";
        internal static string StopLimitOrderType() => "{StopLimitOrderType}";
        internal static string StopOrderType() => "{StopOrderType}";
        internal static string SymbolNotFound() => "{SymbolNotFound}";
        internal static string TakerFeeChangedText() => "{TakerFeeChangedText}";
        internal static string TakerFeeTitle() => "{TakerFeeTitle}";
        internal static string TickersRefreshError() => "{TickersRefreshError}";
        internal static string To() => "{To}";
        internal static string TokenSetting() => "{TokenSetting}";
        internal static string TokenSideSetting() => "{TokenSideSetting}";
        internal static string TokenSideTitle() => "{TokenSideTitle}";
        internal static string TokenTitle() => "{TokenTitle}";
        internal static string TrailingActivated() => "{TrailingActivated}";
        internal static string TrailingNotActivated() => "{TrailingNotActivated}";
        internal static string TrailingStatus() => "{TrailingStatus}";
        internal static string TrailingStopOrderType() => "{TrailingStopOrderType}";
        internal static string TrailingWaitingActivation() => "{TrailingWaitingActivation}";
        internal static string UnknownOrderStatus() => "{UnknownOrderStatus}";
        internal static string UsdAsset() => "{UsdAsset}";
        internal static string VisibleQuantity() => "{VisibleQuantity}";
    }
}
