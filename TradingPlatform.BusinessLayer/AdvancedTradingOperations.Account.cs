namespace TradingPlatform.BusinessLayer;

public sealed partial class AdvancedTradingOperations
{
    /// <summary>Cancels the orders and closes the positions of the symbol on one account.</summary>
    public AdvancedTradingOperationResult Flatten(Symbol symbol, Account account, string sendingSource)
    {
        bool OnAccount(Account a) => a != null && account != null && a.ConnectionId == account.ConnectionId && a.Id == account.Id;
        var orders = Core.Instance.Orders.Where(o => SameSymbol(o.Symbol, symbol) && OnAccount(o.Account)).ToArray();
        return Combine(this.CancelOrders(orders, sendingSource), CloseWhere(p => SameSymbol(p.Symbol, symbol) && OnAccount(p.Account), sendingSource));
    }
}
