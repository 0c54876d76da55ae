namespace TradingPlatform.BusinessLayer;

/// <summary>Which way a price moved from the one before it.</summary>
public enum TickDirection
{
    None,
    Up,
    Down,
}
