namespace TradingPlatform.BusinessLayer;

/// <summary>The length of a history's bars: a number of base periods (ticks, seconds, minutes...).</summary>
public partial struct Period : IEquatable<Period>
{
    public BasePeriod BasePeriod { get; }
    public int PeriodMultiplier { get; }

    public Period(BasePeriod basePeriod, int periodMultiplier)
    {
        this.BasePeriod = basePeriod;
        this.PeriodMultiplier = periodMultiplier;
    }

    public static Period TICK1 => new(BasePeriod.Tick, 1);
    public static Period SECOND1 => new(BasePeriod.Second, 1);
    public static Period MIN1 => new(BasePeriod.Minute, 1);
    public static Period MIN5 => new(BasePeriod.Minute, 5);
    public static Period MIN15 => new(BasePeriod.Minute, 15);
    public static Period MIN30 => new(BasePeriod.Minute, 30);
    public static Period HOUR1 => new(BasePeriod.Hour, 1);
    public static Period HOUR4 => new(BasePeriod.Hour, 4);
    public static Period DAY1 => new(BasePeriod.Day, 1);
    public static Period WEEK1 => new(BasePeriod.Week, 1);

    /// <summary>The period's length; zero for tick periods, which have no fixed length.</summary>
    public TimeSpan Duration => this.BasePeriod switch
    {
        BasePeriod.Second => TimeSpan.FromSeconds(this.PeriodMultiplier),
        BasePeriod.Minute => TimeSpan.FromMinutes(this.PeriodMultiplier),
        BasePeriod.Hour => TimeSpan.FromHours(this.PeriodMultiplier),
        BasePeriod.Day => TimeSpan.FromDays(this.PeriodMultiplier),
        BasePeriod.Week => TimeSpan.FromDays(7 * this.PeriodMultiplier),
        BasePeriod.Month => TimeSpan.FromDays(30 * this.PeriodMultiplier),
        BasePeriod.Year => TimeSpan.FromDays(365 * this.PeriodMultiplier),
        _ => TimeSpan.Zero,
    };

    /// <summary>The period's length in DateTime ticks.</summary>
    public long Ticks => this.Duration.Ticks;

    public bool Equals(Period other) => other.BasePeriod == this.BasePeriod && other.PeriodMultiplier == this.PeriodMultiplier;
    public override bool Equals(object obj) => obj is Period other && this.Equals(other);
    public override int GetHashCode() => HashCode.Combine(this.BasePeriod, this.PeriodMultiplier);
    public static bool operator ==(Period left, Period right) => left.Equals(right);
    public static bool operator !=(Period left, Period right) => !left.Equals(right);

    public override string ToString() => $"{this.PeriodMultiplier} {this.BasePeriod}";
}
