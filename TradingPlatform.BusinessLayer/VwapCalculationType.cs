namespace TradingPlatform.BusinessLayer;

public enum VwapCalculationType
{
    Cumulative,
}
