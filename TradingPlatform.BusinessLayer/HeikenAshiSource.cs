namespace TradingPlatform.BusinessLayer;

/// <summary>The bars Heiken-Ashi candles are built over: the time units line up with <see cref="BasePeriod"/>; Volume is volume bars.</summary>
public enum HeikenAshiSource
{
    Tick = BasePeriod.Tick,
    Second = BasePeriod.Second,
    Min = BasePeriod.Minute,
    Hour = BasePeriod.Hour,
    Day = BasePeriod.Day,
    Week = BasePeriod.Week,
    Month = BasePeriod.Month,
    Year = BasePeriod.Year,
    Volume,
}
