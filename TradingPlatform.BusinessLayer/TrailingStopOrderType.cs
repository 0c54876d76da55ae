namespace TradingPlatform.BusinessLayer;

public partial class TrailingStopOrderType : OrderType
{
    public TrailingStopOrderType(params TimeInForce[] allowedTifs) : base(allowedTifs) { }
    public override string Name => TrailingStop;
    public override OrderTypeBehavior Behavior => OrderTypeBehavior.TrailingStop;
}
