namespace TradingPlatform.BusinessLayer;

public partial class PlaceOrderRequestParameters
{
    /// <summary>A request to place an order like the given one (e.g. a state of the order history): its symbol, account, side, type, prices, quantity, TIF and position.</summary>
    public PlaceOrderRequestParameters(IOrder order)
    {
        if (order == null)
            return;
        this.Symbol = order.Symbol;
        this.Account = order.Account;
        this.Side = order.Side;
        this.OrderTypeId = order.OrderTypeId;
        this.Price = order.Price;
        this.TriggerPrice = order.TriggerPrice;
        this.Quantity = order.TotalQuantity;
        this.TimeInForce = order.TimeInForce;
        this.PositionId = order.PositionId;
    }
}
