namespace a;

/// <summary>
/// The part's hidden-string accessor (absent; called by the MarketHighLow and MarketPriceLimits messages for their
/// default market id). Its table is not in the repository: the accessor returns a marker made from its own name.
/// </summary>
internal static class ba
{
    internal static string 넌냻() => "{넌냻}";
}
