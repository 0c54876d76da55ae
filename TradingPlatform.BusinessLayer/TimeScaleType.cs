namespace TradingPlatform.BusinessLayer;

/// <summary>How a chart's time scale places an aggregation's bars: evenly by bar (tick-built bars), by
/// time (time bars), or each bar ending at the next tick's time.</summary>
public enum TimeScaleType
{
    Ticks = 0,
    Time = 1,
    OnNextTick = 2,
}
