namespace TradingPlatform.BusinessLayer;

public enum VwapStdCalculationType
{
    StandardDeviation,
    VWAPVariance,
}
