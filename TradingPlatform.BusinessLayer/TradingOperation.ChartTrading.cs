namespace TradingPlatform.BusinessLayer;

// The chart's trading overlay (007's order tool OrderTradingToolView, its controller OrderTradingObjectControl and the SL/TP tool):
// the operations it asks about on a working order, and the order/position it asks them for.
public partial class TradingOperation
{
    /// <summary>Cancelling a working order.</summary>
    public static TradingOperation CancelOrder { get; } = new(nameof(CancelOrder));

    /// <summary>The order tool's name for cancelling an order.</summary>
    public static TradingOperation OrderCancel => CancelOrder;

    /// <summary>Changing a working order (its price, trigger price, quantity).</summary>
    public static TradingOperation OrderModify { get; } = new(nameof(OrderModify));

    /// <summary>Attaching or changing an order's stop-loss.</summary>
    public static TradingOperation OrderStopLoss { get; } = new(nameof(OrderStopLoss));

    /// <summary>Attaching or changing an order's take-profit.</summary>
    public static TradingOperation OrderTakeProfit { get; } = new(nameof(OrderTakeProfit));

    /// <summary>Making an order's (or position's) stop-loss trail.</summary>
    public static TradingOperation OrderStopLossTrail { get; } = new(nameof(OrderStopLossTrail));

    /// <summary>Closing a position.</summary>
    public static TradingOperation ClosePosition { get; } = new(nameof(ClosePosition));

    // the ladder's order and position tools' names (src/_): modifying, moving (dragging), cancelling an order,
    // closing a position
    public static TradingOperation ModifyOrder => OrderModify;
    public static TradingOperation After_MoveOrder => OrderModify;
    public static TradingOperation After_CancelOrder => CancelOrder;
    public static TradingOperation After_ClosePosition => ClosePosition;
}

public partial class TradingOperationParameters
{
    private IOrder order;
    private Position position;

    /// <summary>The order the operation is about; its symbol and account stand for the operation's where none is set.</summary>
    public IOrder Order
    {
        get => this.order;
        set
        {
            this.order = value;
            this.Symbol ??= value?.Symbol;
            this.Account ??= value?.Account;
        }
    }

    /// <summary>The position the operation is about; its symbol and account stand for the operation's where none is set.</summary>
    public Position Position
    {
        get => this.position;
        set
        {
            this.position = value;
            this.Symbol ??= value?.Symbol;
            this.Account ??= value?.Account;
        }
    }
}

public static partial class TradingOperations
{
    /// <summary>Whether the order may get (or change) a stop-loss: its connection is connected and its rule allows it.</summary>
    public static RuleCheckResult IsOrderSlAllowed(TradingOperationParameters parameters) => IsAllowed(TradingOperation.OrderStopLoss, parameters);

    /// <summary>Whether the order may get (or change) a take-profit.</summary>
    public static RuleCheckResult IsOrderTpAllowed(TradingOperationParameters parameters) => IsAllowed(TradingOperation.OrderTakeProfit, parameters);

    /// <summary>Whether the order's (or position's) stop-loss may trail.</summary>
    public static RuleCheckResult IsOrderSLTrailAllowed(TradingOperationParameters parameters) => IsAllowed(TradingOperation.OrderStopLossTrail, parameters);
}

public sealed partial class Core
{
    /// <summary>Changes a working order's quantity (the chart order tool's quantity editor): the order's own parameters
    /// with the new quantity, through the vendor of its connection.</summary>
    public TradingOperationResult ModifyOrder(Order order, double quantity)
    {
        var parameters = new ModifyOrderRequestParameters(order);
        if (!double.IsNaN(quantity))
            parameters.Quantity = quantity;
        return this.ModifyOrder(parameters);
    }
}

public partial class Symbol
{
    /// <summary>The distance from an open price to a price in points, counted in the side's favour (a buy gains above
    /// its open price, a sell below), with the symbol's precision (the SL/TP plates in points).</summary>
    public string GetFormattedPoints(Side side, double price, double openPrice)
        => this.GetFormattedPoints(side == Side.Buy ? price - openPrice : openPrice - price, null);

    /// <summary>The number of ticks from a price to that price moved by a difference (signed).</summary>
    public double CalculateTicks(double price, decimal difference)
        => this.CalculateTicks(price, (double)((decimal)price + difference));
}
