namespace TradingPlatform.BusinessLayer;

public enum VwapCalculationType
{
    Cumulative,
    // the VWAP settings' names
    Regular,
    Rolling,
}
