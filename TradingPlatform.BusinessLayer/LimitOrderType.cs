namespace TradingPlatform.BusinessLayer;

public partial class LimitOrderType : OrderType
{
    public LimitOrderType(params TimeInForce[] allowedTifs) : base(allowedTifs) { }
    public override string Name => Limit;
    public override OrderTypeBehavior Behavior => OrderTypeBehavior.Limit;
}
