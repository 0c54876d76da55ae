namespace TradingPlatform.BusinessLayer;

/// <summary>What an order type tells about its orders: fill price, order form settings, confirmations, validation.</summary>
public abstract partial class OrderType
{
    public virtual string Abbreviation => this.Name;

    /// <summary>Makes the order form's balance calculators (where the type names none, its connection's vendor).</summary>
    public IBalanceCalculatorFactory BalanceCalculatorFactory { get; protected internal set; }

    /// <summary>The price an order of this type fills at: its limit or trigger price, or the market's side for market orders.</summary>
    public virtual double GetFillPrice(OrderRequestParameters parameters) => this.Behavior switch
    {
        OrderTypeBehavior.Limit or OrderTypeBehavior.StopLimit => parameters.Price,
        OrderTypeBehavior.Stop or OrderTypeBehavior.TrailingStop => parameters.TriggerPrice,
        _ => parameters.Side == Side.Buy ? parameters.Symbol?.Ask ?? double.NaN : parameters.Symbol?.Bid ?? double.NaN,
    };

    /// <summary>The settings of an order form for this type (prices the type uses, quantity, time in force).</summary>
    public virtual IList<SettingItem> GetOrderSettings(OrderRequestParameters parameters, FormatSettings formatSettings)
    {
        var settings = new List<SettingItem>();
        // the side (046's order entry shows it as the buy/sell switch and builds its request from it)
        settings.Add(new SettingItemSelectorLocalized("Side", parameters?.Side ?? Side.Buy, new List<SelectItem> { new("Buy", Side.Buy), new("Sell", Side.Sell) }));
        if (this.Behavior is OrderTypeBehavior.Limit or OrderTypeBehavior.StopLimit)
            settings.Add(new SettingItemDouble("Price", parameters?.Price ?? double.NaN));
        if (this.Behavior is OrderTypeBehavior.Stop or OrderTypeBehavior.StopLimit or OrderTypeBehavior.TrailingStop)
            settings.Add(new SettingItemDouble("TriggerPrice", parameters?.TriggerPrice ?? double.NaN));
        settings.Add(new SettingItemDouble("Quantity", parameters?.Quantity ?? 0));
        if (this.AllowedTifs?.Length > 0)
            settings.Add(new SettingItemSelectorLocalized("Time in force", parameters?.TimeInForce ?? this.AllowedTifs[0], this.AllowedTifs.Select(t => new SelectItem(t.ToString(), t)).ToList()));
        return settings;
    }

    public string GetConfirmMessage(PlaceOrderRequestParameters placeRequest, FormatSettings formatSettings) => this.GetPlaceConfirmMessage(placeRequest, formatSettings);

    public string GetConfirmMessage(ModifyOrderRequestParameters modifyRequest, FormatSettings formatSettings) => this.GetModifyConfirmMessage(modifyRequest, formatSettings);

    protected virtual string GetPlaceConfirmMessage(PlaceOrderRequestParameters placeRequest, FormatSettings formatSettings)
        => $"Place {placeRequest.Message}?";

    protected virtual string GetModifyConfirmMessage(ModifyOrderRequestParameters modifyRequest, FormatSettings formatSettings)
        => $"Modify order {modifyRequest.OrderId}: {modifyRequest.Message}?";

    public virtual string GetCancelConfirmMessage(CancelOrderRequestParameters cancelRequest, FormatSettings formatSettings)
        => $"Cancel order {cancelRequest.OrderId}?";

    /// <summary>Whether a request of this type can be sent: a positive quantity and the prices the type needs.</summary>
    public virtual ValidateResult ValidateOrderRequestParameters(OrderRequestParameters parameters)
    {
        if (parameters.Quantity <= 0)
            return ValidateResult.NotValid("Quantity must be greater than zero");
        if (this.Behavior is OrderTypeBehavior.Limit or OrderTypeBehavior.StopLimit && double.IsNaN(parameters.Price))
            return ValidateResult.NotValid("Price is not set");
        if (this.Behavior is OrderTypeBehavior.Stop or OrderTypeBehavior.StopLimit && double.IsNaN(parameters.TriggerPrice))
            return ValidateResult.NotValid("Trigger price is not set");
        return ValidateResult.Valid;
    }
}
