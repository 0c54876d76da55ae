namespace TradingPlatform.BusinessLayer;

/// <summary>A market order sent once the market touches its trigger price: it takes a trigger price only.</summary>
public partial class MarketIfTouchedOrderType : OrderType
{
    public const string MarketIfTouched = "Market If Touched";

    public MarketIfTouchedOrderType(params TimeInForce[] allowedTifs) : base(allowedTifs) { }
    public override string Name => MarketIfTouched;
    public override OrderTypeBehavior Behavior => OrderTypeBehavior.Stop;
}
