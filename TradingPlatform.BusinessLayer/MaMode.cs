namespace TradingPlatform.BusinessLayer;

/// <summary>Kind of moving average.</summary>
public enum MaMode
{
    SMA,
    EMA,
    SMMA,
    LWMA,
}
