namespace TradingPlatform.BusinessLayer;

public abstract partial class OrderRequestParameters
{
    private IList<SettingItem> additionalParameters = new List<SettingItem>();

    /// <summary>
    /// Keeps the order form's settings; the order's fields still unset (no quantity, no prices) take the values of the
    /// settings of their names ("Quantity", "Price", "TriggerPrice", "TrailOffset"), and the side and time in force those
    /// of "Side" and "Time in force", where the list holds them: an order entry builds its request from its form's
    /// settings alone (046), then may convert the quantity (units to lots), which a later list doesn't undo.
    /// </summary>
    private void SetAdditionalParameters(IList<SettingItem> value)
    {
        this.additionalParameters = value;
        if (value == null || value.Count == 0)
            return;
        if (value.TryGetValue("Side", out Side side))
            this.Side = side;
        if (double.IsNaN(this.Price) && value.TryGetValue("Price", out double price))
            this.Price = price;
        if (double.IsNaN(this.TriggerPrice) && value.TryGetValue("TriggerPrice", out double triggerPrice))
            this.TriggerPrice = triggerPrice;
        if (double.IsNaN(this.TrailOffset) && value.TryGetValue("TrailOffset", out double trailOffset))
            this.TrailOffset = trailOffset;
        if ((this.Quantity == 0 || double.IsNaN(this.Quantity)) && value.TryGetValue("Quantity", out double quantity))
            this.Quantity = quantity;
        if (value.TryGetValue("Time in force", out TimeInForce timeInForce))
            this.TimeInForce = timeInForce;
    }

    /// <summary>Takes every field of the order the other request describes (046's saved orders keep a request so).</summary>
    public void UpdateFrom(OrderRequestParameters other)
    {
        if (other == null)
            return;
        this.CancellationToken = other.CancellationToken;
        this.Symbol = other.Symbol;
        this.Account = other.Account;
        this.Side = other.Side;
        this.OrderTypeId = other.OrderTypeId;
        this.Price = other.Price;
        this.TriggerPrice = other.TriggerPrice;
        this.TrailOffset = other.TrailOffset;
        this.Quantity = other.Quantity;
        this.TimeInForce = other.TimeInForce;
        this.ExpirationTime = other.ExpirationTime;
        this.PositionId = other.PositionId;
        this.GroupId = other.GroupId;
        this.Comment = other.Comment;
        this.additionalParameters = other.AdditionalParameters; // the fields are copied: the list is not read again
        this.StopLossItems = other.StopLossItems;
        this.TakeProfitItems = other.TakeProfitItems;
    }
}
