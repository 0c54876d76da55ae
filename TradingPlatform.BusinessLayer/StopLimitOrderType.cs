namespace TradingPlatform.BusinessLayer;

public partial class StopLimitOrderType : OrderType
{
    public StopLimitOrderType(params TimeInForce[] allowedTifs) : base(allowedTifs) { }
    public override string Name => StopLimit;
    public override OrderTypeBehavior Behavior => OrderTypeBehavior.StopLimit;
}
