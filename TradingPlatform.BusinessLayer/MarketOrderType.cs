namespace TradingPlatform.BusinessLayer;

public partial class MarketOrderType : OrderType
{
    public MarketOrderType(params TimeInForce[] allowedTifs) : base(allowedTifs) { }
    public override string Name => Market;
    public override OrderTypeBehavior Behavior => OrderTypeBehavior.Market;
}
