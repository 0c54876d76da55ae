namespace TradingPlatform.BusinessLayer;

/// <summary>
/// What an order request carries: symbol, account, side, type, prices, quantity and time in force. The symbol's and
/// account's ids follow the objects where those are set.
/// </summary>
public abstract partial class OrderRequestParameters : TradingRequestParameters
{
    private string symbolId;
    private string accountId;

    public Symbol Symbol { get; set; }
    public Account Account { get; set; }

    public string SymbolId
    {
        get => this.Symbol?.Id ?? this.symbolId;
        set => this.symbolId = value;
    }

    public string AccountId
    {
        get => this.Account?.Id ?? this.accountId;
        set => this.accountId = value;
    }

    public Side Side { get; set; }
    public string OrderTypeId { get; set; }
    public double Price { get; set; } = double.NaN;
    public double TriggerPrice { get; set; } = double.NaN;
    public double TrailOffset { get; set; } = double.NaN;
    public double Quantity { get; set; }
    public TimeInForce TimeInForce { get; set; } = TimeInForce.Day;
    public DateTime ExpirationTime { get; set; }
    public string PositionId { get; set; }
    public string GroupId { get; set; }
    public string Comment { get; set; }

    /// <summary>The vendor's own order settings (from its order settings list), by name.</summary>
    public IList<SettingItem> AdditionalParameters { get => this.additionalParameters; set => this.SetAdditionalParameters(value); }

    protected OrderRequestParameters()
    { }

    /// <summary>A request for an order like the given one (its symbol, account, side, type, prices and quantity).</summary>
    protected OrderRequestParameters(Order order)
    {
        if (order == null)
            return;
        this.Symbol = order.Symbol;
        this.Account = order.Account;
        this.Side = order.Side;
        this.OrderTypeId = order.OrderTypeId;
        this.Price = order.Price;
        this.TriggerPrice = order.TriggerPrice;
        this.Quantity = order.TotalQuantity;
        this.TimeInForce = order.TimeInForce;
        this.PositionId = order.PositionId;
        this.Comment = order.Comment;
    }
}
