namespace BybitV5Vendor;

/// <summary>
/// The vendor's fixed texts (messages, rule and additional-info names, aggregation names). The class is not in the
/// repository: each text is a marker made from its own name.
/// </summary>
internal static class Strings
{
    public const string Ask = "{Ask}";
    public const string Bid = "{Bid}";
    public const string Bid_Ask = "{Bid_Ask}";
    public const string BybitFeedName = "{BybitFeedName}";
    public const string BybitName = "{BybitName}";
    public const string GroupInfo = "{GroupInfo}";
    public const string HistoryType = "{HistoryType}";
    public const string LocalizationGroup = "{LocalizationGroup}";
    public const string MaxLeverage = "{MaxLeverage}";
    public const string MaxOrderAmt = "{MaxOrderAmt}";
    public const string MaxOrderQty = "{MaxOrderQty}";
    public const string MidPoint = "{MidPoint}";
    public const string MinLeverage = "{MinLeverage}";
    public const string MinOrderAmt = "{MinOrderAmt}";
    public const string MinOrderQty = "{MinOrderQty}";
    public const string NotSupported = "{NotSupported}";
    public const string OperationCancelled = "{OperationCancelled}";
    public const string PostOnlyMaxOrderQty = "{PostOnlyMaxOrderQty}";
    public const string RequiredSystemSymbol = "{RequiredSystemSymbol}";
    public const string Symbol = "{Symbol}";
    public const string SymbolLicence = "{SymbolLicence}";
    public const string Ticks = "{Ticks}";
    public const string Trade = "{Trade}";
}
