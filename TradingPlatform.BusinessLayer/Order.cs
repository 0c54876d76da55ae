using TradingPlatform.BusinessLayer.Integration;

namespace TradingPlatform.BusinessLayer;

/// <summary>A working order of a connection.</summary>
public partial class Order
{
    public string Id { get; private set; }
    public Symbol Symbol { get; private set; }
    public Account Account { get; private set; }
    public Side Side { get; private set; }
    public string OrderTypeId { get; private set; }
    public double Price { get; private set; }
    public double TriggerPrice { get; private set; }
    public double TotalQuantity { get; private set; }
    public double FilledQuantity { get; private set; }
    public double RemainingQuantity => this.TotalQuantity - this.FilledQuantity;
    public double AverageFillPrice { get; private set; }
    public OrderStatus Status { get; private set; }
    public TimeInForce TimeInForce { get; private set; }
    public DateTime LastUpdateTime { get; private set; }
    public string PositionId { get; private set; }
    public string Comment { get; private set; }
    public string ConnectionId { get; private set; }
    public Connection Connection { get; private set; }

    public event Action<Order> Updated;

    internal Order(MessageOpenOrder message, Connection connection)
    {
        this.Connection = connection;
        this.ConnectionId = connection?.Id;
        this.Update(message);
    }

    internal void Update(MessageOpenOrder message)
    {
        this.Id = message.OrderId;
        this.Symbol = this.Connection?.BusinessObjects.GetSymbol(message.SymbolId);
        this.Account = this.Connection?.BusinessObjects.GetAccount(message.AccountId);
        this.Side = message.Side;
        this.OrderTypeId = message.OrderTypeId;
        this.Price = message.Price;
        this.TriggerPrice = message.TriggerPrice;
        this.TotalQuantity = message.TotalQuantity;
        this.FilledQuantity = message.FilledQuantity;
        this.AverageFillPrice = message.AverageFillPrice;
        this.Status = message.Status;
        this.TimeInForce = message.TimeInForce;
        this.LastUpdateTime = message.LastUpdateTime;
        this.PositionId = message.PositionId;
        this.Comment = message.Comment;
        this.GroupId = message.GroupId;
        this.TakeProfitItems = message.TakeProfitItems?.ToArray() ?? Array.Empty<SlTpHolder>();
        this.StopLossItems = message.StopLossItems?.ToArray() ?? Array.Empty<SlTpHolder>();
        this.ApplyDetails(message);
        this.Updated?.Invoke(this);
    }

    public override string ToString() => $"{this.Id} {this.Side} {this.TotalQuantity} {this.Symbol} @ {this.Price}";
}
