namespace TradingPlatform.BusinessLayer;

public partial struct Period
{
    /// <summary>The period as the watchlist names an indicator's bars, e.g. "5 min", "1 hour".</summary>
    public string Format()
    {
        string unit = this.BasePeriod switch
        {
            BasePeriod.Tick => "tick",
            BasePeriod.Second => "sec",
            BasePeriod.Minute => "min",
            BasePeriod.Hour => "hour",
            BasePeriod.Day => "day",
            BasePeriod.Week => "week",
            BasePeriod.Month => "month",
            _ => "year"
        };
        return $"{this.PeriodMultiplier} {unit}";
    }
}
