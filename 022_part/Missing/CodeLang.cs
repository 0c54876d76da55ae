// Stand in for the localised text tables the margin trading vendor and the margin account worker name (CodeLang,
// CodeLangExternalMarketVendor, VendorStrings), absent from the sources. Nothing is decoded: each entry is a marker made
// from its own name.
internal static class CodeLang
{
    public const string cConnectionToStream = "{cConnectionToStream}";
}

internal static class CodeLangExternalMarketVendor
{
    public const string cExecutionUpdate = "{cExecutionUpdate}";
    public const string cLoadCancelledByUserTemplatePlaceholder = "{cLoadCancelledByUserTemplatePlaceholder}";
    public const string cLoading = "{cLoading}";
    public const string cMarginClientNotSpecified = "{cMarginClientNotSpecified}";
    public const string cToken = "{cToken}";
}

internal static class VendorStrings
{
    public static string BtcAssetId() => "{BtcAssetId}";
    public static string MarginAccountMarkerId() => "{MarginAccountMarkerId}";
    public static string MarginGroup() => "{MarginGroup}";
    public static string MarginLevelId() => "{MarginLevelId}";
    public static string MarginLevelName() => "{MarginLevelName}";
    public static string TotalAssetOfBtcId() => "{TotalAssetOfBtcId}";
    public static string TotalAssetOfBtcName() => "{TotalAssetOfBtcName}";
    public static string TotalLiabilityOfBtcId() => "{TotalLiabilityOfBtcId}";
    public static string TotalLiabilityOfBtcName() => "{TotalLiabilityOfBtcName}";
    public static string TotalNetAssetOfBtcId() => "{TotalNetAssetOfBtcId}";
    public static string TotalNetAssetOfBtcName() => "{TotalNetAssetOfBtcName}";
}
