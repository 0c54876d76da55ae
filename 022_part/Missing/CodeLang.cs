// Stand in for the localised text tables the margin trading vendor and the margin account worker name (CodeLang,
// CodeLangExternalMarketVendor, VendorStrings), absent from the sources. Nothing is decoded: each entry is a marker made
// from its own name.
internal static class CodeLang
{
    public const string cAmount = "{cAmount}";
    public const string cAsset = "{cAsset}";
    public const string cBorrowQuestion = "{cBorrowQuestion}";
    public const string cConnectionToStream = "{cConnectionToStream}";
    public const string cLocalizationContext = "{cLocalizationContext}";
    public const string cManualConnectionRequired = "{cManualConnectionRequired}";
    public const string cRepay = "{cRepay}";
    public const string cRepayQuestion = "{cRepayQuestion}";
    public const string cSymbol = "{cSymbol}";
}

internal static class CodeLangExternalMarketVendor
{
    public const string cAvailableTemplatePlaceholder = "{cAvailableTemplatePlaceholder}";
    public const string cBorrow = "{cBorrow}";
    public const string cBorrowAssetTemplatePlaceholder = "{cBorrowAssetTemplatePlaceholder}";
    public const string cBorrowAssetTemplatePlaceholder1 = "{cBorrowAssetTemplatePlaceholder1}";
    public const string cBorrowTemplatePlaceholder = "{cBorrowTemplatePlaceholder}";
    public const string cBorrowedAmountTemplatePlaceholder = "{cBorrowedAmountTemplatePlaceholder}";
    public const string cDebtTemplatePlaceholder = "{cDebtTemplatePlaceholder}";
    public const string cExecutionUpdate = "{cExecutionUpdate}";
    public const string cInterestTemplatePlaceholder = "{cInterestTemplatePlaceholder}";
    public const string cIsolated = "{cIsolated}";
    public const string cIsolatedDescription = "{cIsolatedDescription}";
    public const string cLimitTemplatePlaceholder = "{cLimitTemplatePlaceholder}";
    public const string cLoadCancelledByUserTemplatePlaceholder = "{cLoadCancelledByUserTemplatePlaceholder}";
    public const string cLoading = "{cLoading}";
    public const string cMarginClientNotSpecified = "{cMarginClientNotSpecified}";
    public const string cRepaidAmountTemplatePlaceholder = "{cRepaidAmountTemplatePlaceholder}";
    public const string cRepay = "{cRepay}";
    public const string cRepayAssetTemplatePlaceholder = "{cRepayAssetTemplatePlaceholder}";
    public const string cSpot = "{cSpot}";
    public const string cSpotDescription = "{cSpotDescription}";
    public const string cToken = "{cToken}";
    public const string cType = "{cType}";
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
