using TradingPlatform.BusinessLayer.Integration;

namespace TradingPlatform.BusinessLayer;

/// <summary>One state of an order in the order history of a connection.</summary>
public partial class OrderHistory
{
    private readonly MessageOrderHistory message;

    public string Id => this.message.OrderId;
    public Symbol Symbol { get; }
    public Account Account { get; }
    public Side Side => this.message.Side;
    public string OrderTypeId => this.message.OrderTypeId;
    public double Price => this.message.Price;
    public double TriggerPrice => this.message.TriggerPrice;
    public double TotalQuantity => this.message.TotalQuantity;
    public double FilledQuantity => this.message.FilledQuantity;
    public OrderStatus Status => this.message.Status;
    public TimeInForce TimeInForce => this.message.TimeInForce;
    public DateTime LastUpdateTime => this.message.LastUpdateTime;

    internal OrderHistory(MessageOrderHistory message, Connection connection)
    {
        this.message = message;
        this.Symbol = connection?.BusinessObjects.GetSymbol(message.SymbolId);
        this.Account = connection?.BusinessObjects.GetAccount(message.AccountId);
    }

    /// <summary>The message this state is made of, to send elsewhere.</summary>
    public MessageOrderHistory BuildMessage() => new(this.message);
}
