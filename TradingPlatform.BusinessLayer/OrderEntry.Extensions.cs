using TradingPlatform.BusinessLayer.LocalOrders;

namespace TradingPlatform.BusinessLayer;

/// <summary>
/// Members 046's order entry reads of positions, orders, P/L items, the core and its group operations, written as
/// extension members: the orders and trades panels add some of the same members to the types themselves, and a type's
/// own member, where there is one, is taken before these.
/// </summary>
public static class OrderEntryMembers
{
    extension(Position position)
    {
        /// <summary>The price the position would close at now: the bid for a long, the ask for a short (the last price
        /// where that side has none; NaN without prices).</summary>
        public double CurrentPrice
        {
            get
            {
                if (position.Symbol == null)
                    return double.NaN;
                double price = position.Side == Side.Buy ? position.Symbol.Bid : position.Symbol.Ask;
                return double.IsNaN(price) || price <= 0 ? position.Symbol.Last : price;
            }
        }

        /// <summary>The working stop order that closes the position (its own, else one on its symbol and account on the
        /// other side).</summary>
        public Order StopLoss => FindClosingOrder(position, b => b is OrderTypeBehavior.Stop or OrderTypeBehavior.StopLimit or OrderTypeBehavior.TrailingStop);

        /// <summary>The working limit order that closes the position.</summary>
        public Order TakeProfit => FindClosingOrder(position, b => b == OrderTypeBehavior.Limit);

        /// <summary>The fee of closing the position now (null while there is no price).</summary>
        public PnLItem Fee
        {
            get
            {
                double closePrice = position.CurrentPrice;
                if (position.Symbol == null || double.IsNaN(closePrice) || closePrice <= 0)
                    return null;
                return Core.Instance.CalculatePnL(new PnLRequestParameters
                {
                    Account = position.Account, Symbol = position.Symbol, PositionId = position.Id, Quantity = position.Quantity,
                    Side = position.Side, OpenPrice = position.OpenPrice, ClosePrice = closePrice
                })?.Fee;
            }
        }
    }

    extension(IOrder order)
    {
        /// <summary>The order's stop-losses (a kind of order that holds none: an empty list).</summary>
        public IList<SlTpHolder> StopLossItems => new List<SlTpHolder>();

        /// <summary>The order's take-profits.</summary>
        public IList<SlTpHolder> TakeProfitItems => new List<SlTpHolder>();

        /// <summary>The order's extra fields (a local order's; none for the others).</summary>
        public AdditionalInfoCollection AdditionalInfo => order is LocalOrder local ? local.AdditionalInfo : null;
    }

    extension(ITradingObject tradingObject)
    {
        /// <summary>The object's id on its connection (an order's or a position's).</summary>
        public string Id => tradingObject switch
        {
            IOrder o => o.Id,
            Position p => p.Id,
            _ => null
        };
    }

    /// <summary>The value with its asset (the position screens' P/L and fee).</summary>
    public static string Format(this PnLItem item)
        => item == null ? string.Empty : item.Asset != null ? item.Asset.FormatPriceWithCurrency(item.Value) : item.Value.ToString("0.########");

    /// <summary>The order type of that id (or name) on the connection of that id.</summary>
    public static OrderType GetOrderType(this Core core, string orderTypeId, string connectionId)
        => core.Connections[connectionId]?.OrderTypes.FirstOrDefault(t => t.Id == orderTypeId)
           ?? core.Connections[connectionId]?.OrderTypes.FirstOrDefault(t => t.Name == orderTypeId);

    public static AdvancedTradingOperationResult CancelOrders(this AdvancedTradingOperations operations, Symbol symbol, Account account, string sendingSource)
        => operations.CancelOrders(Core.Instance.Orders.Where(o => symbol != null && symbol.IsSameAs(o.Symbol) && SameAccount(o.Account, account)).ToArray(), sendingSource);

    public static AdvancedTradingOperationResult CancelOrders(this AdvancedTradingOperations operations, Symbol symbol, Account account, Side side, string sendingSource)
        => operations.CancelOrders(Core.Instance.Orders.Where(o => symbol != null && symbol.IsSameAs(o.Symbol) && SameAccount(o.Account, account) && o.Side == side).ToArray(), sendingSource);

    /// <summary>Turns the positions of the symbol on the account round: each is closed and the same quantity is bought or
    /// sold the other way at market.</summary>
    public static AdvancedTradingOperationResult ReversePosition(this AdvancedTradingOperations operations, Symbol symbol, Account account, string sendingSource)
    {
        var positions = Core.Instance.Positions.Where(p => symbol != null && symbol.IsSameAs(p.Symbol) && SameAccount(p.Account, account)).ToArray();
        if (positions.Length == 0)
            return AdvancedTradingOperationResult.Error("No position to reverse");
        var market = symbol.GetAlowedOrderTypes(OrderTypeUsage.Order).FirstOrDefault(t => t.Behavior == OrderTypeBehavior.Market);
        if (market == null)
            return AdvancedTradingOperationResult.Error("The symbol has no market order type");

        foreach (var position in positions)
        {
            var closed = Core.Instance.ClosePosition(new ClosePositionRequestParameters { Position = position, SendingSource = sendingSource });
            if (closed.Status != TradingOperationResultStatus.Success)
                return AdvancedTradingOperationResult.Error(closed.Message);
            var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
            {
                Symbol = position.Symbol, Account = position.Account, OrderTypeId = market.Id, Quantity = position.Quantity,
                Side = position.Side == Side.Buy ? Side.Sell : Side.Buy, SendingSource = sendingSource
            });
            if (placed.Status != TradingOperationResultStatus.Success)
                return AdvancedTradingOperationResult.Error(placed.Message);
        }
        return AdvancedTradingOperationResult.Success(positions.Length);
    }

    /// <summary>
    /// Moves the position's stop-loss to its open price plus the offset in ticks (in its favour), or places a stop order
    /// there; refused while the market hasn't passed that level.
    /// </summary>
    public static AdvancedTradingOperationResult BreakEven(this AdvancedTradingOperations operations, Position position, int offset, string sendingSource)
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
            modify.SetExecutionPrice(price);
            result = Core.Instance.ModifyOrder(modify);
        }
        else
        {
            var stopType = position.Symbol.GetAlowedOrderTypes(OrderTypeUsage.Order).FirstOrDefault(t => t.Behavior == OrderTypeBehavior.Stop);
            if (stopType == null)
                return AdvancedTradingOperationResult.Error("The symbol has no stop order type");
            result = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
            {
                Symbol = position.Symbol, Account = position.Account, OrderTypeId = stopType.Id, Quantity = position.Quantity,
                Side = position.Side == Side.Buy ? Side.Sell : Side.Buy, TriggerPrice = price, PositionId = position.Id, SendingSource = sendingSource
            });
        }
        return result.Status == TradingOperationResultStatus.Success
            ? AdvancedTradingOperationResult.Success(result.OrderId)
            : AdvancedTradingOperationResult.Error(result.Message);
    }

    private static Order FindClosingOrder(Position position, Func<OrderTypeBehavior, bool> behavior)
    {
        var candidates = Core.Instance.Orders.Where(o => o.Symbol != null && position.Symbol != null && o.Symbol.IsSameAs(position.Symbol)
                                                         && SameAccount(o.Account, position.Account) && o.Side != position.Side
                                                         && o.OrderType != null && behavior(o.OrderType.Behavior)).ToList();
        return candidates.FirstOrDefault(o => o.PositionId != null && o.PositionId == position.Id) ?? candidates.FirstOrDefault();
    }

    private static bool SameAccount(Account a, Account b) => a != null && b != null && a.ConnectionId == b.ConnectionId && a.Id == b.Id;
}
