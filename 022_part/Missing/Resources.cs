namespace BinanceVendor;

/// <summary>
/// Stands in for the part's resource texts (Properties/Resources, absent from the sources; here beside the part's
/// namespace, as the core's namespace Resources would hide it from BinanceVendor.Properties) the futures account worker
/// reads. Nothing is decoded: each text is a marker made from its own name.
/// </summary>
internal static class Resources
{
    public static string AccountAdditionalInfoGroupSettings => "{AccountAdditionalInfoGroupSettings}";

    public static string AccountAdditionalInfoGroupStatus => "{AccountAdditionalInfoGroupStatus}";

    public static string AccountAdditionalInfoIdBalance => "{AccountAdditionalInfoIdBalance}";

    public static string AccountAdditionalInfoIdBalanceTotal => "{AccountAdditionalInfoIdBalanceTotal}";

    public static string AccountAdditionalInfoIdCollateral => "{AccountAdditionalInfoIdCollateral}";

    public static string AccountAdditionalInfoIdCollateralTotal => "{AccountAdditionalInfoIdCollateralTotal}";

    public static string AccountAdditionalInfoIdConnectionStatus => "{AccountAdditionalInfoIdConnectionStatus}";

    public static string AccountAdditionalInfoIdHedgeMode => "{AccountAdditionalInfoIdHedgeMode}";

    public static string AccountAdditionalInfoIdMarginMode => "{AccountAdditionalInfoIdMarginMode}";

    public static string AccountAdditionalInfoIdMarginRatio => "{AccountAdditionalInfoIdMarginRatio}";

    public static string AccountAdditionalInfoIdOpenOrders => "{AccountAdditionalInfoIdOpenOrders}";

    public static string AccountAdditionalInfoIdOpenPositions => "{AccountAdditionalInfoIdOpenPositions}";

    public static string AccountAdditionalInfoIdPositionMode => "{AccountAdditionalInfoIdPositionMode}";

    public static string AccountAdditionalInfoIdProfit => "{AccountAdditionalInfoIdProfit}";

    public static string AccountAdditionalInfoIdProfitTotal => "{AccountAdditionalInfoIdProfitTotal}";

    public static string AccountAdditionalInfoIdRebateStatus => "{AccountAdditionalInfoIdRebateStatus}";

    public static string AccountAdditionalInfoIdRebateStatusValueIsNot => "{AccountAdditionalInfoIdRebateStatusValueIsNot}";

    public static string AccountAdditionalInfoIdRebateStatusValueThere => "{AccountAdditionalInfoIdRebateStatusValueThere}";

    public static string AccountAdditionalInfoIdTotalAvailableBalance => "{AccountAdditionalInfoIdTotalAvailableBalance}";

    public static string AccountAdditionalInfoIdTotalMarginRequired => "{AccountAdditionalInfoIdTotalMarginRequired}";

    public static string AccountAdditionalInfoNameBalance => "{AccountAdditionalInfoNameBalance}";

    public static string AccountAdditionalInfoNameBalanceTotal => "{AccountAdditionalInfoNameBalanceTotal}";

    public static string AccountAdditionalInfoNameCollateralTotal => "{AccountAdditionalInfoNameCollateralTotal}";

    public static string AccountAdditionalInfoNameMarginMode => "{AccountAdditionalInfoNameMarginMode}";

    public static string AccountAdditionalInfoNameMarginRatio => "{AccountAdditionalInfoNameMarginRatio}";

    public static string AccountAdditionalInfoNameOpenOrders => "{AccountAdditionalInfoNameOpenOrders}";

    public static string AccountAdditionalInfoNameOpenPositions => "{AccountAdditionalInfoNameOpenPositions}";

    public static string AccountAdditionalInfoNameRebateStatus => "{AccountAdditionalInfoNameRebateStatus}";

    public static string AccountAdditionalInfoNameTotalAvailableBalance => "{AccountAdditionalInfoNameTotalAvailableBalance}";

    public static string AccountAdditionalInfoNameTotalMarginRequired => "{AccountAdditionalInfoNameTotalMarginRequired}";

    public static string AccountAdditionalInfoVariablePart => "{AccountAdditionalInfoVariablePart}";

    public static string AccountFeedFutures => "{AccountFeedFutures}";

    public static string BinanceCom => "{BinanceCom}";

    public static string AccountGroupActiveData => "{AccountGroupActiveData}";

    public static string Balance => "{Balance}";

    public static string BalanceAccount => "{BalanceAccount}";

    public static string BalanceColumn => "{BalanceColumn}";

    public static string BalanceWithdraw => "{BalanceWithdraw}";

    public static string BalanceWithdrawColumn => "{BalanceWithdrawColumn}";

    public static string Bnfcr => "{Bnfcr}";

    public static string CollateralColumn => "{CollateralColumn}";

    public static string CommaSeparator => "{CommaSeparator}";

    public static string ColumnGroup => "{ColumnGroup}";

    public static string DefaultAccountId => "{DefaultAccountId}";

    public static string FormatSyntaxForDecimalValue => "{FormatSyntaxForDecimalValue}";

    public static string LeverageNumberFormat => "{LeverageNumberFormat}";

    public static string MarginModeCrossed => "{MarginModeCrossed}";

    public static string MarginModeIsolated => "{MarginModeIsolated}";

    public static string Maximum => "{Maximum}";

    public static string MaximumColumn => "{MaximumColumn}";

    public static string PerpetualContractType => "{PerpetualContractType}";

    public static string ProfitColumn => "{ProfitColumn}";

    public static string RequiredAcuracyAssetId => "{RequiredAcuracyAssetId}";

    public static string SymbolConnector => "{SymbolConnector}";

    public static string Usdt => "{Usdt}";
}
