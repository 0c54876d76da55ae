namespace BybitV5Vendor;

/// <summary>
/// Keys of the vendor (category names, position-index and order-type ids, the account-type info key). The class
/// is not in the repository: each key is a marker made from its own name.
/// </summary>
internal static class BybitV5Keys
{
    public const string AccountTypeKey = "{AccountTypeKey}";
    public const string BuyPositionIdx = "{BuyPositionIdx}";
    public const string InverseCategory = "{InverseCategory}";
    public const string LimitOrderType = "{LimitOrderType}";
    public const string LinearCategory = "{LinearCategory}";
    public const string MarketOrderType = "{MarketOrderType}";
    public const string OneWayPositionIdx = "{OneWayPositionIdx}";
    public const string OptionCategory = "{OptionCategory}";
    public const string ReverseMarketOrderType = "{ReverseMarketOrderType}";
    public const string SdexCategory = "{SdexCategory}";
    public const string SellPositionIdx = "{SellPositionIdx}";
    public const string SpotCategory = "{SpotCategory}";
    public const string SpreadCategory = "{SpreadCategory}";
    public const string StopLossMarketOrderType = "{StopLossMarketOrderType}";
    public const string StopMarketOrderType = "{StopMarketOrderType}";
    public const string TakeProfitMarketOrderType = "{TakeProfitMarketOrderType}";
    public const string TpslLimitOrderType = "{TpslLimitOrderType}";
    public const string TpslMarketOrderType = "{TpslMarketOrderType}";
    public const string UnifiedCategory = "{UnifiedCategory}";
}
