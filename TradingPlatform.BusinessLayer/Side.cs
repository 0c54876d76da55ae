namespace TradingPlatform.BusinessLayer;

/// <summary>Side of an order, trade or position.</summary>
public enum Side
{
    Buy,
    Sell,
}
