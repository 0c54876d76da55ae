using TradingPlatform.BusinessLayer.LocalOrders;

namespace TradingPlatform.BusinessLayer;

/// <summary>
/// What the orders and positions panels ask of the core: order types, working and local orders together, closing a
/// position, and the positions closed in this session. A position that leaves its connection is kept as a
/// ClosedPosition, announced after the position's removal; a closed position leaves the list (announced before the
/// new position) when a position of the same id opens again on its connection. The panels list both under one id.
/// </summary>
public sealed partial class Core
{
    private readonly List<ClosedPosition> closedPositions = new();

    /// <summary>The order types of every connected connection.</summary>
    public OrderType[] OrderTypes => this.Connections.Connected.SelectMany(c => c.OrderTypes).ToArray();

    /// <summary>The order type of that id (or name) on the connection.</summary>
    public OrderType GetOrderType(string orderTypeId, string connectionId)
        => this.Connections[connectionId]?.OrderTypes.FirstOrDefault(t => t.Id == orderTypeId)
           ?? this.Connections[connectionId]?.OrderTypes.FirstOrDefault(t => t.Name == orderTypeId);

    /// <summary>The working orders of every connected connection followed by the local orders.</summary>
    public IOrder[] GetOrdersAndLocalOrders() => this.Orders.Cast<IOrder>().Concat(this.LocalOrders.Orders).ToArray();

    /// <summary>Closes the whole position through its connection.</summary>
    public TradingOperationResult ClosePosition(Position position, string sendingSource = null)
        => this.ClosePosition(new ClosePositionRequestParameters { Position = position, SendingSource = sendingSource });

    public ClosedPosition[] ClosedPositions
    {
        get
        {
            lock (this.closedPositions)
                return this.closedPositions.ToArray();
        }
    }

    public event Action<Position> ClosedPositionAdded;
    public event Action<Position> ClosedPositionRemoved;

    private void OnPositionClosed(Position position)
    {
        if (position == null || position is ClosedPosition)
            return;
        var closed = new ClosedPosition(position);
        lock (this.closedPositions)
            this.closedPositions.Add(closed);
        this.ClosedPositionAdded?.Invoke(closed);
    }

    private void OnPositionReopened(Position position)
    {
        if (position == null || position is ClosedPosition)
            return;
        ClosedPosition[] reopened;
        lock (this.closedPositions)
        {
            reopened = this.closedPositions.Where(c => c.UniqueId == position.UniqueId).ToArray();
            this.closedPositions.RemoveAll(c => c.UniqueId == position.UniqueId);
        }
        foreach (var closed in reopened)
            this.ClosedPositionRemoved?.Invoke(closed);
    }
}
