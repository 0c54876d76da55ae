namespace LMAXVendor
{
    /// <summary>The platform's order type ids the toolkit maps the broker's order types to (the core's order types).</summary>
    internal static class OrderTypePatterns
    {
        internal const string LimitOrder = TradingPlatform.BusinessLayer.OrderType.Limit;
        internal const string StopOrder = TradingPlatform.BusinessLayer.OrderType.Stop;
        internal const string StopLimitOrder = TradingPlatform.BusinessLayer.OrderType.StopLimit;
    }
}
