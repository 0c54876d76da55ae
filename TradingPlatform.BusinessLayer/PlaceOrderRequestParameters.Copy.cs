namespace TradingPlatform.BusinessLayer;

public partial class PlaceOrderRequestParameters
{
    /// <summary>A new order like the one the given request describes.</summary>
    public PlaceOrderRequestParameters(OrderRequestParameters other)
        : base(other)
    { }
}
