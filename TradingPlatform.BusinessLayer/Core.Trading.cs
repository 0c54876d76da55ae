using TradingPlatform.BusinessLayer.Integration;

namespace TradingPlatform.BusinessLayer;

public sealed partial class Core
{
    /// <summary>A working order appeared on a connection.</summary>
    public event Action<Order> OrderAdded;
    /// <summary>An order left the book (filled, cancelled or refused).</summary>
    public event Action<Order> OrderRemoved;
    public event Action<Position> PositionAdded;
    public event Action<Position> PositionRemoved;
    /// <summary>One of the user's orders was filled (wholly or in part).</summary>
    public event Action<Trade> TradeAdded;

    /// <summary>Working orders of every connected connection.</summary>
    public Order[] Orders => this.Connections.Connected.SelectMany(c => c.BusinessObjects.Orders).ToArray();

    /// <summary>Open positions of every connected connection.</summary>
    public Position[] Positions => this.Connections.Connected.SelectMany(c => c.BusinessObjects.Positions).ToArray();

    public Order GetOrderById(string orderId, string connectionId = null)
        => this.Orders.FirstOrDefault(o => o.Id == orderId && (connectionId == null || o.ConnectionId == connectionId));

    public Position GetPositionById(string positionId, string connectionId = null)
        => this.Positions.FirstOrDefault(p => p.Id == positionId && (connectionId == null || p.ConnectionId == connectionId));

    /// <summary>Places an order through the vendor of the symbol's (or account's) connection.</summary>
    public TradingOperationResult PlaceOrder(PlaceOrderRequestParameters parameters)
        => Execute(parameters, parameters?.Symbol?.Connection ?? parameters?.Account?.Connection, v => v.PlaceOrder(parameters));

    /// <summary>Changes a working order through the vendor of its connection.</summary>
    public TradingOperationResult ModifyOrder(ModifyOrderRequestParameters parameters)
        => Execute(parameters, parameters?.Order?.Connection ?? parameters?.Symbol?.Connection ?? parameters?.Account?.Connection, v => v.ModifyOrder(parameters));

    /// <summary>Cancels a working order through the vendor of its connection.</summary>
    public TradingOperationResult CancelOrder(CancelOrderRequestParameters parameters)
        => Execute(parameters, parameters?.Order?.Connection, v => v.CancelOrder(parameters));

    /// <summary>Closes a position through the vendor of its connection.</summary>
    public TradingOperationResult ClosePosition(ClosePositionRequestParameters parameters)
        => Execute(parameters, parameters?.Position?.Connection, v => v.ClosePosition(parameters));

    /// <summary>Searches the instruments of the named connection (every connected one where none is named).</summary>
    public IList<Symbol> SearchSymbols(SearchSymbolsRequestParameters parameters)
        => this.Connections.Connected
            .Where(c => parameters.ConnectionId == null || c.Id == parameters.ConnectionId)
            .SelectMany(c => c.SearchSymbols(parameters))
            .ToList();

    /// <summary>The symbol of that id on the named connection (every connected one where none is named), looked up by its vendor where needed.</summary>
    public Symbol GetSymbol(GetSymbolRequestParameters parameters, string connectionId = null)
    {
        connectionId ??= parameters.ConnectionId;
        foreach (var connection in this.Connections.Connected.Where(c => connectionId == null || c.Id == connectionId))
        {
            var symbol = connection.GetSymbol(parameters);
            if (symbol != null)
                return symbol;
        }
        return null;
    }

    private static TradingOperationResult Execute(RequestParameters parameters, Connection connection, Func<Vendor, TradingOperationResult> request)
    {
        if (parameters == null)
            return TradingOperationResult.CreateError(0, "No request");
        if (connection == null)
            return TradingOperationResult.CreateError(parameters.RequestId, "The request names no connection (symbol, account, order or position)");
        return connection.Execute(parameters, request);
    }

    internal void OnOrderAdded(Order order) => this.OrderAdded?.Invoke(order);
    internal void OnOrderRemoved(Order order) => this.OrderRemoved?.Invoke(order);
    internal void OnPositionAdded(Position position)
    {
        this.OnPositionReopened(position);
        this.PositionAdded?.Invoke(position);
    }
    internal void OnPositionRemoved(Position position)
    {
        this.PositionRemoved?.Invoke(position);
        this.OnPositionClosed(position);
    }
    internal void OnTradeAdded(Trade trade) => this.TradeAdded?.Invoke(trade);
}
