namespace TradingPlatform.BusinessLayer;

/// <summary>How an order type works in the book.</summary>
public enum OrderTypeBehavior
{
    Market,
    Limit,
    Stop,
    StopLimit,
    TrailingStop,
}
