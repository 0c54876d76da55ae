namespace TradingPlatform.BusinessLayer;

// The group operations of the panels, hotkeys and alert actions: cancel orders and close positions by symbol, side,
// order type or profit. The result is a success with the number of orders/positions acted on, or the first error.
public sealed partial class AdvancedTradingOperations
{
    public AdvancedTradingOperationResult CancelOrders(string sendingSource) => CancelWhere(o => true, sendingSource);

    public AdvancedTradingOperationResult CancelOrders(Symbol symbol, string sendingSource) => CancelWhere(o => SameSymbol(o.Symbol, symbol), sendingSource);

    public AdvancedTradingOperationResult CancelOrders(Side side, string sendingSource) => CancelWhere(o => o.Side == side, sendingSource);

    public AdvancedTradingOperationResult CancelOrders(Symbol symbol, Side side, string sendingSource) => CancelWhere(o => SameSymbol(o.Symbol, symbol) && o.Side == side, sendingSource);

    public AdvancedTradingOperationResult CancelOrders(OrderTypeBehavior behavior, string sendingSource) => CancelWhere(o => o.OrderType?.Behavior == behavior, sendingSource);

    public AdvancedTradingOperationResult CancelOrders(Symbol symbol, OrderTypeBehavior behavior, string sendingSource)
        => CancelWhere(o => SameSymbol(o.Symbol, symbol) && o.OrderType?.Behavior == behavior, sendingSource);

    public AdvancedTradingOperationResult CancelOrders(Order[] orders, string sendingSource) => Cancel(orders ?? Array.Empty<Order>(), sendingSource);

    public AdvancedTradingOperationResult ClosePositions(string sendingSource) => CloseWhere(p => true, sendingSource);

    public AdvancedTradingOperationResult ClosePositions(Symbol symbol, string sendingSource) => CloseWhere(p => SameSymbol(p.Symbol, symbol), sendingSource);

    public AdvancedTradingOperationResult ClosePositions(Side side, string sendingSource) => CloseWhere(p => p.Side == side, sendingSource);

    public AdvancedTradingOperationResult ClosePositions(Symbol symbol, Side side, string sendingSource) => CloseWhere(p => SameSymbol(p.Symbol, symbol) && p.Side == side, sendingSource);

    public AdvancedTradingOperationResult CloseNegativePositions(string sendingSource) => CloseWhere(p => PnLTicks(p) < 0, sendingSource);

    public AdvancedTradingOperationResult CloseNegativePositions(Symbol symbol, string sendingSource) => CloseWhere(p => SameSymbol(p.Symbol, symbol) && PnLTicks(p) < 0, sendingSource);

    public AdvancedTradingOperationResult ClosePositivePositions(string sendingSource) => CloseWhere(p => PnLTicks(p) > 0, sendingSource);

    public AdvancedTradingOperationResult ClosePositivePositions(Symbol symbol, string sendingSource) => CloseWhere(p => SameSymbol(p.Symbol, symbol) && PnLTicks(p) > 0, sendingSource);

    /// <summary>Cancels every order and closes every position.</summary>
    public AdvancedTradingOperationResult Flatten(string sendingSource) => Combine(this.CancelOrders(sendingSource), this.ClosePositions(sendingSource));

    /// <summary>Cancels the orders and closes the positions of the symbol.</summary>
    public AdvancedTradingOperationResult Flatten(Symbol symbol, string sendingSource) => Combine(this.CancelOrders(symbol, sendingSource), this.ClosePositions(symbol, sendingSource));

    private static bool SameSymbol(Symbol a, Symbol b) => a != null && b != null && a.ConnectionId == b.ConnectionId && a.Id == b.Id;

    private static double PnLTicks(Position position) => position.GrossPnLTicks;

    private static AdvancedTradingOperationResult CancelWhere(Func<Order, bool> filter, string sendingSource)
        => Cancel(Core.Instance.Orders.Where(filter).ToArray(), sendingSource);

    private static AdvancedTradingOperationResult Cancel(Order[] orders, string sendingSource)
    {
        foreach (var order in orders)
        {
            var result = order.Cancel(sendingSource);
            if (result.Status != TradingOperationResultStatus.Success)
                return AdvancedTradingOperationResult.Error(result.Message);
        }
        return AdvancedTradingOperationResult.Success(orders.Length);
    }

    private static AdvancedTradingOperationResult CloseWhere(Func<Position, bool> filter, string sendingSource)
    {
        var positions = Core.Instance.Positions.Where(filter).ToArray();
        foreach (var position in positions)
        {
            var result = Core.Instance.ClosePosition(new ClosePositionRequestParameters { Position = position, SendingSource = sendingSource });
            if (result.Status != TradingOperationResultStatus.Success)
                return AdvancedTradingOperationResult.Error(result.Message);
        }
        return AdvancedTradingOperationResult.Success(positions.Length);
    }

    private static AdvancedTradingOperationResult Combine(AdvancedTradingOperationResult first, AdvancedTradingOperationResult second)
        => first.Status != AdvancedTradingOperationResultStatus.Success ? first : second;
}
