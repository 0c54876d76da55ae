/*
 * Wraps a Position so it can be handled as an IOrder, presenting it as an already filled market
 * order. Identity, account, symbol, side, quantity and open price come from the position.
 * Order-only values such as group id, trigger price, stop loss and time in force return defaults,
 * NaN or empty arrays.
 */
using TradingPlatform.BusinessLayer;

namespace LocalCopyTradingPanel.Misc;

internal class PositionDecorator : IOrder
{
    private readonly Position position;

    public event Action<IOrder> Updated;

    public PositionDecorator(Position position)
    {
        this.position = position;
    }

    public string Id => position.Id;
    public Account Account => position.Account;
    public Symbol Symbol => position.Symbol;
    public Side Side => position.Side;
    public string Comment => default;
    public AdditionalInfoCollection AdditionalInfo => position.AdditionalInfo;
    public string UniqueId => position.UniqueId;
    public string GroupId => default;
    public double TotalQuantity => position.Quantity;
    /// <summary>
    /// Takes the first order type allowed for orders on the symbol that has market behavior; it is
    /// null when the symbol allows none, which also makes OrderTypeId null.
    /// </summary>
    public OrderType OrderType => position.Symbol.GetAlowedOrderTypes(OrderTypeUsage.Order).FirstOrDefault(ot => ot.Behavior == OrderTypeBehavior.Market);
    public double Price => position.OpenPrice;
    public double TriggerPrice => double.NaN;
    public double TrailOffset => double.NaN;
    public OrderStatus Status => OrderStatus.Filled;
    public DateTime LastUpdateTime => position.OpenTime;
    public string PositionId => default;
    public SlTpHolder StopLoss => default;
    public SlTpHolder TakeProfit => default;
    public SlTpHolder[] StopLossItems => Array.Empty<SlTpHolder>();
    public SlTpHolder[] TakeProfitItems => Array.Empty<SlTpHolder>();
    public string ConnectionId => position.ConnectionId;
    public string OrderTypeId => OrderType?.Id;
    public TimeInForce TimeInForce => default;
    public DateTime ExpirationTime => default;
    public BusinessObjectState State => position.State;
    /// <summary>
    /// Matches the Filled status: nothing remains, and the whole position quantity counts as filled
    /// at the open price.
    /// </summary>
    public double RemainingQuantity => 0d;
    public double FilledQuantity => position.Quantity;
    public string OriginalStatus => default;
    public double AverageFillPrice => position.OpenPrice;
    public string Remarks => default;
}
