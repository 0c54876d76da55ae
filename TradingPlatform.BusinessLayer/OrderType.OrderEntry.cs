namespace TradingPlatform.BusinessLayer;

public abstract partial class OrderType : IComparable
{
    /// <summary>The name of the order form's setting that holds the price the order type is placed at (the limit price,
    /// else the trigger price; none for a market order).</summary>
    public virtual string PriceItemId => this.Behavior switch
    {
        OrderTypeBehavior.Limit or OrderTypeBehavior.StopLimit => "Price",
        OrderTypeBehavior.Stop or OrderTypeBehavior.TrailingStop => "TriggerPrice",
        _ => null,
    };

    /// <summary>Fills the form's price settings from the market: the price the order's side trades at now (the ask for a
    /// buy, the bid for a sell; the last price where there is none).</summary>
    public virtual void SetDefaultPrices(SettingItem[] settings, OrderRequestParameters parameters)
    {
        var symbol = parameters?.Symbol;
        if (settings == null || symbol == null)
            return;
        double price = parameters.Side == Side.Buy ? symbol.Ask : symbol.Bid;
        if (double.IsNaN(price) || price <= 0)
            price = symbol.Last;
        if (double.IsNaN(price) || price <= 0)
            return;
        foreach (var name in new[] { "Price", "TriggerPrice" })
            if (settings.FirstOrDefault(s => s?.Name == name) is { } item)
                item.Value = price;
    }

    /// <summary>The confirmation of a request of either kind.</summary>
    public string GetConfirmMessage(OrderRequestParameters request, FormatSettings formatSettings) => request switch
    {
        ModifyOrderRequestParameters modify => this.GetModifyConfirmMessage(modify, formatSettings),
        PlaceOrderRequestParameters place => this.GetPlaceConfirmMessage(place, formatSettings),
        _ => this.GetPlaceConfirmMessage(new PlaceOrderRequestParameters(request), formatSettings),
    };

    /// <summary>Order types sort by name (046's order type lists).</summary>
    public int CompareTo(object obj) => obj is OrderType other ? string.Compare(this.Name, other.Name, StringComparison.Ordinal) : 1;
}
