namespace TradingPlatform.BusinessLayer;

// 046's order entry buttons: cancel by order type, close, flatten and SL/TP adjustment on one symbol and account (the
// others the order entry uses are in OrderEntry.Extensions.cs).
public sealed partial class AdvancedTradingOperations
{
    public AdvancedTradingOperationResult CancelOrders(Symbol symbol, Account account, OrderTypeBehavior behavior, string sendingSource)
        => CancelWhere(o => SameSymbol(o.Symbol, symbol) && OnAccount(o.Account, account) && o.OrderType?.Behavior == behavior, sendingSource);

    public AdvancedTradingOperationResult ClosePositions(Symbol symbol, Account account, string sendingSource)
        => CloseWhere(p => SameSymbol(p.Symbol, symbol) && OnAccount(p.Account, account), sendingSource);

    /// <summary>Cancels the account's orders and closes its positions.</summary>
    public AdvancedTradingOperationResult Flatten(Account account, string sendingSource)
        => Combine(CancelWhere(o => OnAccount(o.Account, account), sendingSource), CloseWhere(p => OnAccount(p.Account, account), sendingSource));

    /// <summary>Adjusts both brackets of the position: its stop orders and its limit orders on the other side each
    /// become one order for its whole quantity (the given orders, else the position's own).</summary>
    public AdvancedTradingOperationResult AdjustSlTp(Position position, IList<Order> orders, string sendingSource)
    {
        if (position == null)
            return AdvancedTradingOperationResult.Error("No position");
        orders ??= Core.Instance.Orders.Where(o => SameSymbol(o.Symbol, position.Symbol) && OnAccount(o.Account, position.Account) && o.Side != position.Side).ToList();
        var stops = orders.Where(o => o.OrderType?.Behavior is OrderTypeBehavior.Stop or OrderTypeBehavior.StopLimit or OrderTypeBehavior.TrailingStop).ToList();
        var limits = orders.Where(o => o.OrderType?.Behavior == OrderTypeBehavior.Limit).ToList();
        var stopResult = stops.Count > 0 ? this.AdjustStopLoss(position, stops, null, sendingSource) : AdvancedTradingOperationResult.Success(0);
        var limitResult = limits.Count > 0 ? this.AdjustTakeProfit(position, limits, null, sendingSource) : AdvancedTradingOperationResult.Success(0);
        return Combine(stopResult, limitResult);
    }

    private static bool OnAccount(Account a, Account b) => a != null && b != null && a.ConnectionId == b.ConnectionId && a.Id == b.Id;
}
