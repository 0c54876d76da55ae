namespace TradingPlatform.BusinessLayer;

/// <summary>A request to change a working order: its id and the new values (the order's own by default).</summary>
public partial class ModifyOrderRequestParameters : OrderRequestParameters
{
    public override RequestType Type => RequestType.ModifyOrder;

    public string OrderId { get; set; }
    public Order Order { get; set; }

    public ModifyOrderRequestParameters()
    { }

    public ModifyOrderRequestParameters(Order order)
        : base(order)
    {
        this.Order = order;
        this.OrderId = order?.Id;
    }
}
