using System.Globalization;

namespace TradingPlatform.BusinessLayer;

public abstract partial class OrderRequestParameters
{
    private OrderType orderType;

    public List<SlTpHolder> StopLossItems { get; set; } = new();
    public List<SlTpHolder> TakeProfitItems { get; set; } = new();

    /// <summary>The first stop-loss; setting one replaces them all.</summary>
    public SlTpHolder StopLoss
    {
        get => this.StopLossItems.FirstOrDefault();
        set
        {
            this.StopLossItems.Clear();
            if (value != null)
                this.StopLossItems.Add(value);
        }
    }

    /// <summary>The first take-profit; setting one replaces them all.</summary>
    public SlTpHolder TakeProfit
    {
        get => this.TakeProfitItems.FirstOrDefault();
        set
        {
            this.TakeProfitItems.Clear();
            if (value != null)
                this.TakeProfitItems.Add(value);
        }
    }

    /// <summary>The connection the request goes to: its symbol's, else its account's.</summary>
    public override string ConnectionId => this.Symbol?.ConnectionId ?? this.Account?.ConnectionId;

    /// <summary>The request's order type: the one set, else the symbol's allowed type of OrderTypeId.</summary>
    public OrderType OrderType
    {
        get => this.orderType != null && this.orderType.Id == this.OrderTypeId
            ? this.orderType
            : this.Symbol?.GetAlowedOrderTypes(OrderTypeUsage.All).FirstOrDefault(t => t.Id == this.OrderTypeId);
        set
        {
            this.orderType = value;
            this.OrderTypeId = value?.Id;
        }
    }

    /// <summary>A copy of the request (a new request: its own number and lists).</summary>
    public object Clone()
    {
        var clone = (OrderRequestParameters)this.MemberwiseClone();
        clone.RequestId = NewRequestId();
        clone.additionalParameters = this.AdditionalParameters?.ToList() ?? new List<SettingItem>(); // fields are cloned: not read again
        clone.StopLossItems = this.StopLossItems.ToList();
        clone.TakeProfitItems = this.TakeProfitItems.ToList();
        return clone;
    }

    /// <summary>Sets the price the order executes at: the limit price, or the trigger price of stop kinds.</summary>
    public void SetExecutionPrice(double price)
    {
        switch (this.OrderType?.Behavior)
        {
            case OrderTypeBehavior.Stop:
            case OrderTypeBehavior.StopLimit:
            case OrderTypeBehavior.TrailingStop:
                this.TriggerPrice = price;
                break;
            case OrderTypeBehavior.Market:
                break;
            default:
                this.Price = price;
                break;
        }
    }

    /// <summary>A one-line text of the request for logs.</summary>
    public override string Message
    {
        get
        {
            string F(double value) => double.IsNaN(value) ? null : value.ToString(CultureInfo.InvariantCulture);
            var parts = new List<string> { this.Side.ToString(), this.Quantity.ToString(CultureInfo.InvariantCulture), this.Symbol?.Name ?? this.SymbolId, this.OrderTypeId };
            if (F(this.Price) is { } price)
                parts.Add("price " + price);
            if (F(this.TriggerPrice) is { } trigger)
                parts.Add("trigger " + trigger);
            parts.Add(this.TimeInForce.ToString());
            if (this.Account != null)
                parts.Add("account " + this.Account.Name);
            return string.Join(" ", parts.Where(p => !string.IsNullOrEmpty(p)));
        }
    }

    public override string ToString() => this.Message;
}
