namespace TradingPlatform.BusinessLayer;

public static class OrderExtensions
{
    /// <summary>The price an order executes at: its limit price, or the trigger price of stop kinds; NaN for market orders.</summary>
    public static double GetExecutionPrice(this IOrder order)
    {
        var behavior = order.OrderType?.Behavior ?? (double.IsNaN(order.TriggerPrice) ? OrderTypeBehavior.Limit : OrderTypeBehavior.Stop);
        return behavior switch
        {
            OrderTypeBehavior.Limit => order.Price,
            OrderTypeBehavior.Stop or OrderTypeBehavior.StopLimit or OrderTypeBehavior.TrailingStop => order.TriggerPrice,
            _ => double.NaN,
        };
    }
}
