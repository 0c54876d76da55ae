namespace TradingPlatform.BusinessLayer;

/// <summary>How far back a history is loaded: a length given as a period.</summary>
public partial class DateTimeRange
{
    public Period Period { get; private set; }

    public DateTimeRange(Period period)
    {
        this.Period = period;
    }

    public TimeSpan Duration => this.Period.Duration;

    /// <summary>The range ending now: [now - duration, now] (UTC).</summary>
    public DateTime GetFrom(DateTime toUtc) => toUtc - this.Duration;

    public override string ToString() => this.Period.ToString();
}
