namespace TradingPlatform.BusinessLayer;

/// <summary>The unit a Period counts.</summary>
public enum BasePeriod
{
    Tick,
    Second,
    Minute,
    Hour,
    Day,
    Week,
    Month,
    Year,
}
