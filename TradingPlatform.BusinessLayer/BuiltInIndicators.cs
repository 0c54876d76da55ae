namespace TradingPlatform.BusinessLayer;

/// <summary>The core's own indicators, made with their inputs set.</summary>
public sealed partial class BuiltInIndicators
{
    /// <summary>A moving average of a price over a period.</summary>
    public Indicator MA(int period, PriceType priceType, MaMode maMode, IndicatorCalculationType calculationType = IndicatorCalculationType.AllAvailableData)
        => new MovingAverageIndicator
        {
            Period = period,
            SourcePrice = priceType,
            MaType = maMode,
            CalculationType = calculationType
        };
}
