namespace TradingPlatform.BusinessLayer;

public abstract partial class OrderType
{
    /// <summary>What the order type is for: opening orders, closing a position, or both.</summary>
    public OrderTypeUsage Usage { get; protected set; } = OrderTypeUsage.All;

    /// <summary>How the stop-loss and take-profit prices of its orders are given (absolute prices or offsets).</summary>
    public PriceMeasurement SLTPPriceMeasurement { get; set; } = PriceMeasurement.Absolute;
}
