namespace TradingPlatform.BusinessLayer;

public abstract partial class OrderRequestParameters
{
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
        this.AdditionalParameters = other.AdditionalParameters;
        this.StopLossItems = other.StopLossItems;
        this.TakeProfitItems = other.TakeProfitItems;
    }
}
