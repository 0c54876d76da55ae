namespace TradingPlatform.BusinessLayer;

public partial class StopOrderType : OrderType
{
    public StopOrderType(params TimeInForce[] allowedTifs) : base(allowedTifs) { }
    public override string Name => Stop;
    public override OrderTypeBehavior Behavior => OrderTypeBehavior.Stop;
}
