namespace TradingPlatform.BusinessLayer;

public enum HeikenAshiSmoosedType
{
    SMA,
    EMA2,
    LWMA,
    HChLSmoother,
}
