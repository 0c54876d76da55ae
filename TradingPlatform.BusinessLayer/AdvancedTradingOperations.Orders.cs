namespace TradingPlatform.BusinessLayer;

/// <summary>
/// The orders and positions panels' operations: cancel or close by account, time in force, symbol and account; reverse
/// positions (close, then open the same quantity on the other side at market); move the stop loss to break-even.
/// </summary>
public sealed partial class AdvancedTradingOperations
{
    public AdvancedTradingOperationResult CancelOrders(Account account, string sendingSource)
        => CancelWhere(o => SameAccount(o.Account, account), sendingSource);

    public AdvancedTradingOperationResult CancelOrders(TimeInForce timeInForce, string sendingSource)
        => CancelWhere(o => o.TimeInForce == timeInForce, sendingSource);

    public AdvancedTradingOperationResult CancelOrders(Symbol symbol, Account account, string sendingSource)
        => CancelWhere(o => SameSymbol(o.Symbol, symbol) && SameAccount(o.Account, account), sendingSource);

    public AdvancedTradingOperationResult CancelOrders(Symbol symbol, Account account, Side side, string sendingSource)
        => CancelWhere(o => SameSymbol(o.Symbol, symbol) && SameAccount(o.Account, account) && o.Side == side, sendingSource);

    public AdvancedTradingOperationResult ClosePositions(Account account, string sendingSource)
        => CloseWhere(p => SameAccount(p.Account, account), sendingSource);

    public AdvancedTradingOperationResult ReversePosition(Symbol symbol, Account account, string sendingSource)
        => ReverseWhere(p => SameSymbol(p.Symbol, symbol) && SameAccount(p.Account, account), sendingSource);

    public AdvancedTradingOperationResult ReversePositions(Symbol symbol, string sendingSource)
        => ReverseWhere(p => SameSymbol(p.Symbol, symbol), sendingSource);

    public AdvancedTradingOperationResult ReversePositions(Account account, string sendingSource)
        => ReverseWhere(p => SameAccount(p.Account, account), sendingSource);

    public AdvancedTradingOperationResult ReversePositions(string sendingSource)
        => ReverseWhere(p => true, sendingSource);

    /// <summary>
    /// Moves the position's stop loss to its open price plus <paramref name="offset"/> ticks in its favour: the working
    /// stop order is modified, or a stop order for the position's quantity is placed where it has none. Refused while
    /// the market hasn't moved beyond that price in the position's favour.
    /// </summary>
    public AdvancedTradingOperationResult BreakEven(Position position, int offset, string sendingSource)
        => BreakEven(position, offset, null, sendingSource);

    /// <summary>Moves the stop loss to the open price, the request carrying the vendor's additional parameters (a
    /// product code).</summary>
    public AdvancedTradingOperationResult BreakEven(Position position, IList<SettingItem> additionalParameters, string sendingSource)
        => BreakEven(position, 0, additionalParameters, sendingSource);

    private static AdvancedTradingOperationResult BreakEven(Position position, int offset, IList<SettingItem> additionalParameters, string sendingSource)
    {
        if (position?.Symbol == null)
            return AdvancedTradingOperationResult.Error("No position");
        int direction = position.Side == Side.Buy ? 1 : -1;
        double price = position.Symbol.RoundPriceToTickSize(position.Symbol.CalculatePrice(position.OpenPrice, direction * offset));
        double current = position.CurrentPrice;
        if (double.IsNaN(current) || (current - price) * direction <= 0)
            return AdvancedTradingOperationResult.Error("The price hasn't passed the break-even level");

        TradingOperationResult result;
        if (position.StopLoss is { } stop)
        {
            var modify = new ModifyOrderRequestParameters(stop) { SendingSource = sendingSource };
            modify.TriggerPrice = price;
            if (additionalParameters != null)
                modify.AdditionalParameters = additionalParameters;
            result = Core.Instance.ModifyOrder(modify);
        }
        else
        {
            var stopType = position.Connection?.OrderTypes.FirstOrDefault(t => t.Behavior == OrderTypeBehavior.Stop);
            if (stopType == null)
                return AdvancedTradingOperationResult.Error("The connection has no stop order type");
            result = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
            {
                Symbol = position.Symbol, Account = position.Account, Side = position.Side == Side.Buy ? Side.Sell : Side.Buy,
                OrderTypeId = stopType.Id, TriggerPrice = price, Quantity = position.Quantity, PositionId = position.Id,
                TimeInForce = TimeInForce.GTC, SendingSource = sendingSource,
                AdditionalParameters = additionalParameters ?? new List<SettingItem>()
            });
        }
        return result.Status == TradingOperationResultStatus.Success
            ? AdvancedTradingOperationResult.Success(result.OrderId)
            : AdvancedTradingOperationResult.Error(result.Message);
    }

    private static bool SameAccount(Account a, Account b) => a != null && b != null && a.ConnectionId == b.ConnectionId && a.Id == b.Id;

    private static AdvancedTradingOperationResult ReverseWhere(Func<Position, bool> filter, string sendingSource)
    {
        var positions = Core.Instance.Positions.Where(filter).ToArray();
        foreach (var position in positions)
        {
            var marketType = position.Connection?.OrderTypes.FirstOrDefault(t => t.Behavior == OrderTypeBehavior.Market);
            if (marketType == null)
                return AdvancedTradingOperationResult.Error("The connection has no market order type");
            var closed = Core.Instance.ClosePosition(position, sendingSource);
            if (closed.Status != TradingOperationResultStatus.Success)
                return AdvancedTradingOperationResult.Error(closed.Message);
            var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
            {
                Symbol = position.Symbol, Account = position.Account, Side = position.Side == Side.Buy ? Side.Sell : Side.Buy,
                OrderTypeId = marketType.Id, Quantity = position.Quantity, SendingSource = sendingSource
            });
            if (placed.Status != TradingOperationResultStatus.Success)
                return AdvancedTradingOperationResult.Error(placed.Message);
        }
        return AdvancedTradingOperationResult.Success(positions.Length);
    }
}
