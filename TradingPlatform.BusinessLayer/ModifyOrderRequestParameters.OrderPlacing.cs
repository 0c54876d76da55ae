namespace TradingPlatform.BusinessLayer;

public partial class ModifyOrderRequestParameters
{
    /// <summary>A request to change any kind of order (a working one, or one seen through its history).</summary>
    public ModifyOrderRequestParameters(IOrder order)
    {
        if (order == null)
            return;
        this.Order = order as Order;
        this.OrderId = order.Id;
        this.Symbol = order.Symbol;
        this.Account = order.Account;
        this.Side = order.Side;
        this.OrderTypeId = order.OrderTypeId;
        this.Price = order.Price;
        this.TriggerPrice = order.TriggerPrice;
        this.TrailOffset = order.TrailOffset;
        this.Quantity = order.TotalQuantity;
        this.TimeInForce = order.TimeInForce;
        this.PositionId = order.PositionId;
        this.GroupId = order.GroupId;
    }
}
