// The order types the trading vendor lists, their ids the hidden ones its order requests and order messages compare.
using TradingPlatform.BusinessLayer;

namespace 낭
{
    internal class BellaVioMarketOrderType(params TimeInForce[] tifs) : MarketOrderType(tifs) { public override string Id => a.v.냟(); }
    internal class BellaVioLimitOrderType(params TimeInForce[] tifs) : LimitOrderType(tifs) { public override string Id => a.v.넑(); }
    internal class BellaVioStopOrderType(params TimeInForce[] tifs) : StopOrderType(tifs) { public override string Id => a.v.낵(); }
    internal class BellaVioStopLimitOrderType(params TimeInForce[] tifs) : StopLimitOrderType(tifs) { public override string Id => a.v.났(); }
    internal class BellaVioTrailingStopOrderType(params TimeInForce[] tifs) : TrailingStopOrderType(tifs) { public override string Id => a.v.낕(); }
}
