namespace TradingPlatform.BusinessLayer;

public abstract partial class OrderRequestParameters
{
    /// <summary>A request like the given one (e.g. a modify request placed again): every field of the order it describes.</summary>
    protected OrderRequestParameters(OrderRequestParameters other)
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
