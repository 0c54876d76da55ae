namespace TradingPlatform.BusinessLayer;

/// <summary>
/// A request that trades on a connection (place, modify, cancel an order; close a position): what the notification
/// center (046) tells the user of when it is sent and when its answer comes.
/// </summary>
public abstract class TradingRequestParameters : RequestParameters
{
    /// <summary>The connection the request goes to; a request that doesn't name it takes the connection it is sent
    /// through.</summary>
    public virtual string ConnectionId { get; set; }

    /// <summary>A one-line text of the request.</summary>
    public virtual string Message => $"{this.Type} request #{this.RequestId}";
}
