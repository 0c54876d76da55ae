namespace TradingPlatform.BusinessLayer.LocalOrders;

/// <summary>
/// An order kept on the client (not sent to a server): a strategy's pending entry or bracket, shown with the working
/// orders. Its changes (the program's or the user's) raise Updated, which the local orders registry passes on.
/// </summary>
public partial class LocalOrder : IOrder
{
    private double price = double.NaN;
    private double triggerPrice = double.NaN;
    private double trailOffset = double.NaN;
    private double totalQuantity;
    private TimeInForce timeInForce;
    private AdditionalInfoCollection additionalInfo = new();

    public string Id { get; internal set; }
    public Symbol Symbol { get; set; }
    public Account Account { get; set; }
    public Side Side { get; set; }
    public OrderType OrderType { get; set; }
    public string OrderTypeId => this.OrderType?.Id;
    public string GroupId { get; set; }
    public string PositionId { get; set; }

    public double Price { get => this.price; set => this.Set(ref this.price, value); }
    public double TriggerPrice { get => this.triggerPrice; set => this.Set(ref this.triggerPrice, value); }
    public double TrailOffset { get => this.trailOffset; set => this.Set(ref this.trailOffset, value); }
    public double TotalQuantity { get => this.totalQuantity; set => this.Set(ref this.totalQuantity, value); }
    public double RemainingQuantity => this.TotalQuantity;
    public TimeInForce TimeInForce { get => this.timeInForce; set => this.Set(ref this.timeInForce, value); }

    public AdditionalInfoCollection AdditionalInfo
    {
        get => this.additionalInfo;
        set
        {
            this.additionalInfo = value ?? new AdditionalInfoCollection();
            this.OnUpdated();
        }
    }

    /// <summary>What the user may change in the order (rule name to allowed).</summary>
    public LocalOrderRules Rules { get; } = new();

    public event Action<IOrder> Updated;

    private void Set<T>(ref T field, T value)
    {
        if (EqualityComparer<T>.Default.Equals(field, value))
            return;
        field = value;
        this.OnUpdated();
    }

    private void OnUpdated()
    {
        this.Updated?.Invoke(this);
        Core.Instance.LocalOrders.OnOrderUpdated(this);
    }

    public override string ToString() => $"{this.Id} {this.Side} {this.TotalQuantity} {this.Symbol} {this.OrderType?.Name} @ {(double.IsNaN(this.Price) ? this.TriggerPrice : this.Price)}";
}
