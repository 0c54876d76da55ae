using TradingPlatform.BusinessLayer;

namespace LMAXVendor
{
    /// <summary>The platform's order type ids the toolkit maps the broker's order types to (the core's order types).</summary>
    internal static class OrderTypePatterns
    {
        internal const string LimitOrder = TradingPlatform.BusinessLayer.OrderType.Limit;
        internal const string StopOrder = TradingPlatform.BusinessLayer.OrderType.Stop;
        internal const string StopLimitOrder = TradingPlatform.BusinessLayer.OrderType.StopLimit;
        internal const string MarketOrder = TradingPlatform.BusinessLayer.OrderType.Market;

        /// <summary>The order types LMAXVendor.PlaceOrder places, their ids those it compares, with the durations the toolkit maps.</summary>
        internal static IList<OrderType> Allowed()
        {
            var tifs = new[] { TimeInForce.Day, TimeInForce.GTC, TimeInForce.IOC, TimeInForce.FOK };
            return new List<OrderType> { new LmaxMarketOrderType(tifs), new LmaxLimitOrderType(tifs), new LmaxStopOrderType(tifs) };
        }
    }

    internal sealed class LmaxMarketOrderType(params TimeInForce[] tifs) : MarketOrderType(tifs) { public override string Id => a.w.낝(); }

    internal sealed class LmaxLimitOrderType(params TimeInForce[] tifs) : LimitOrderType(tifs) { public override string Id => a.w.낕(); }

    internal sealed class LmaxStopOrderType(params TimeInForce[] tifs) : StopOrderType(tifs) { public override string Id => a.w.낢(); }
}
