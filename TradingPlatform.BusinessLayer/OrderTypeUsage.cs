namespace TradingPlatform.BusinessLayer;

/// <summary>What an order type is used for: opening orders, closing a position (SL/TP), or both.</summary>
public enum OrderTypeUsage
{
    Order,
    Position,
    All,
}
