namespace TradingPlatform.BusinessLayer;

public enum VwapDirection
{
    Up,
    Down,
}
