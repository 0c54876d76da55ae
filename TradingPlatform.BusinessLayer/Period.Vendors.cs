namespace TradingPlatform.BusinessLayer;

public partial struct Period : IComparable<Period>
{
    public static Period SECOND5 => new(BasePeriod.Second, 5);
    public static Period SECOND10 => new(BasePeriod.Second, 10);
    public static Period SECOND15 => new(BasePeriod.Second, 15);
    public static Period SECOND30 => new(BasePeriod.Second, 30);
    public static Period MIN2 => new(BasePeriod.Minute, 2);
    public static Period MIN3 => new(BasePeriod.Minute, 3);
    public static Period MIN4 => new(BasePeriod.Minute, 4);
    public static Period MIN10 => new(BasePeriod.Minute, 10);
    public static Period HOUR2 => new(BasePeriod.Hour, 2);
    public static Period HOUR3 => new(BasePeriod.Hour, 3);
    public static Period HOUR6 => new(BasePeriod.Hour, 6);
    public static Period HOUR8 => new(BasePeriod.Hour, 8);
    public static Period HOUR12 => new(BasePeriod.Hour, 12);
    public static Period MONTH1 => new(BasePeriod.Month, 1);
    public static Period YEAR1 => new(BasePeriod.Year, 1);

    /// <summary>Orders periods by length; tick periods (no fixed length) by their count of ticks, before any time period.</summary>
    public int CompareTo(Period other)
    {
        bool tick = this.BasePeriod == BasePeriod.Tick, otherTick = other.BasePeriod == BasePeriod.Tick;
        if (tick || otherTick)
            return tick && otherTick ? this.PeriodMultiplier.CompareTo(other.PeriodMultiplier) : tick ? -1 : 1;
        return this.Ticks.CompareTo(other.Ticks);
    }

    public static bool operator <(Period left, Period right) => left.CompareTo(right) < 0;
    public static bool operator >(Period left, Period right) => left.CompareTo(right) > 0;
    public static bool operator <=(Period left, Period right) => left.CompareTo(right) <= 0;
    public static bool operator >=(Period left, Period right) => left.CompareTo(right) >= 0;
}
