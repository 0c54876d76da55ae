namespace TradingPlatform.BusinessLayer;

/// <summary>
/// Bracket adjustments: the stop-losses (or take-profits) of a position become one order for the position's whole
/// quantity. One order is modified; several are cancelled and replaced by one at the price of the first (or, with an
/// initial bracket given, at that bracket's distance from the position's open price). The value is the order's id.
/// </summary>
public sealed partial class AdvancedTradingOperations
{
    public AdvancedTradingOperationResult AdjustStopLoss(Position position, IList<Order> orders, SlTpHolder initialStop = null, string sendingSource = null)
        => Adjust(position, orders, initialStop, sendingSource, CloseOrderType.StopLoss);

    public AdvancedTradingOperationResult AdjustTakeProfit(Position position, IList<Order> orders, SlTpHolder initialTake = null, string sendingSource = null)
        => Adjust(position, orders, initialTake, sendingSource, CloseOrderType.TakeProfit);

    private static AdvancedTradingOperationResult Adjust(Position position, IList<Order> orders, SlTpHolder initial, string sendingSource, CloseOrderType type)
    {
        if (position == null || orders == null || orders.Count == 0)
            return AdvancedTradingOperationResult.Error("No position or orders to adjust");

        var first = orders[0];
        double price = initial == null ? first.GetExecutionPrice() : GetBracketPrice(position, initial, type);

        if (orders.Count == 1)
        {
            var modify = new ModifyOrderRequestParameters(first) { Quantity = position.Quantity, SendingSource = sendingSource };
            modify.SetExecutionPrice(price);
            var modified = Core.Instance.ModifyOrder(modify);
            return modified.Status == TradingOperationResultStatus.Success
                ? AdvancedTradingOperationResult.Success(modified.OrderId ?? first.Id)
                : AdvancedTradingOperationResult.Error(modified.Message);
        }

        foreach (var order in orders)
        {
            var cancelled = order.Cancel(sendingSource);
            if (cancelled.Status != TradingOperationResultStatus.Success)
                return AdvancedTradingOperationResult.Error(cancelled.Message);
        }

        var place = new PlaceOrderRequestParameters(first) { Quantity = position.Quantity, SendingSource = sendingSource };
        place.SetExecutionPrice(price);
        var placed = Core.Instance.PlaceOrder(place);
        return placed.Status == TradingOperationResultStatus.Success
            ? AdvancedTradingOperationResult.Success(placed.OrderId)
            : AdvancedTradingOperationResult.Error(placed.Message);
    }

    private static double GetBracketPrice(Position position, SlTpHolder holder, CloseOrderType type)
    {
        if (holder.PriceMeasurement == PriceMeasurement.Absolute)
            return holder.Price;

        int direction = (position.Side == Side.Buy) == (type == CloseOrderType.TakeProfit) ? 1 : -1;
        return position.Symbol.RoundPriceToTickSize(position.Symbol.CalculatePrice(position.OpenPrice, direction * Math.Abs(holder.Price)));
    }
}
