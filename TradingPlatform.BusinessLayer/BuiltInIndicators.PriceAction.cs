namespace TradingPlatform.BusinessLayer;

// The built-in indicator 046's price action screen asks the core for (the average true range of its targets).
public sealed partial class BuiltInIndicators
{
    /// <summary>The average true range over a period, smoothed by the given moving average.</summary>
    public Indicator ATR(int period, MaMode maMode, IndicatorCalculationType calculationType = IndicatorCalculationType.AllAvailableData)
        => new AverageTrueRangeIndicator
        {
            Period = period,
            MaType = maMode,
            CalculationType = calculationType
        };
}
