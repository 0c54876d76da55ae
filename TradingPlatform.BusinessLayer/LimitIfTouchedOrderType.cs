namespace TradingPlatform.BusinessLayer;

/// <summary>A limit order sent to the book once the market touches its trigger price: it takes a trigger and a limit price.</summary>
public partial class LimitIfTouchedOrderType : OrderType
{
    public const string LimitIfTouched = "Limit If Touched";

    public LimitIfTouchedOrderType(params TimeInForce[] allowedTifs) : base(allowedTifs) { }
    public override string Name => LimitIfTouched;
    public override OrderTypeBehavior Behavior => OrderTypeBehavior.StopLimit;
}
