namespace TradingPlatform.BusinessLayer;

/// <summary>A request to place a new order.</summary>
public partial class PlaceOrderRequestParameters : OrderRequestParameters
{
    public override RequestType Type => RequestType.PlaceOrder;

    public PlaceOrderRequestParameters()
    { }

    public PlaceOrderRequestParameters(Order order)
        : base(order)
    { }
}
