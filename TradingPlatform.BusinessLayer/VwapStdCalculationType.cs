namespace TradingPlatform.BusinessLayer;

public enum VwapStdCalculationType
{
    StandardDeviation,
    VWAPVariance,
    Volume, // the VWAP settings' name
}
