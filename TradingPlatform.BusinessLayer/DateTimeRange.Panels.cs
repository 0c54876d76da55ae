namespace TradingPlatform.BusinessLayer;

/// <summary>
/// The range forms the panels' range pickers use: a period back from now (Backward/Previous), the calendar period
/// holding now, optionally shifted back by an offset (Current: "Today", "Yesterday", "This Month"), or fixed (Custom).
/// </summary>
public partial class DateTimeRange : IComparable
{
    private Period? offset;

    /// <summary>A range of the given length back from now (Backward/Previous), the calendar period holding now (Current), or fixed at the current bounds (Custom).</summary>
    public DateTimeRange(Period period, DateTimeRangeType type)
        : this(period)
    {
        if (type == DateTimeRangeType.Custom)
            this.SetRange(this.From, this.To);
        else
            this.RangeType = type;
    }

    /// <summary>The calendar period holding the time <paramref name="offset"/> before now (e.g. a day, a day back: yesterday).</summary>
    public DateTimeRange(Period period, Period offset)
        : this(period, offset, DateTimeRangeType.Current)
    { }

    public DateTimeRange(Period period, Period offset, DateTimeRangeType type)
        : this(period, type)
    {
        this.offset = offset;
    }

    /// <summary>Bounds are computed from the current time when read, so a preset range is always up to date; a Custom range stays as set.</summary>
    public void Update()
    { }

    /// <summary>The bounds (UTC) of a Current range: the calendar period in the selected time zone, ending no later than now.</summary>
    private (DateTime From, DateTime To) GetCurrentBounds()
    {
        var time = Core.Instance.TimeUtils;
        DateTime nowUtc = DateTime.UtcNow;
        DateTime local = time.ConvertFromUTCToSelectedTimeZone(nowUtc);
        if (this.offset is Period back)
            local = Shift(local, back, -1);
        DateTime start = local;
        switch (this.Period.BasePeriod)
        {
            case BasePeriod.Year: start = new DateTime(local.Year, 1, 1); break;
            case BasePeriod.Month: start = new DateTime(local.Year, local.Month, 1); break;
            case BasePeriod.Week: start = local.Date.AddDays(-(((int)local.DayOfWeek + 6) % 7)); break;
            case BasePeriod.Day: start = local.Date; break;
            case BasePeriod.Hour: start = local.Date.AddHours(local.Hour); break;
            case BasePeriod.Minute: start = local.Date.AddHours(local.Hour).AddMinutes(local.Minute); break;
        }
        DateTime fromUtc = time.ConvertFromSelectedTimeZoneToUTC(start);
        DateTime toUtc = time.ConvertFromSelectedTimeZoneToUTC(Shift(start, this.Period, 1));
        return (fromUtc, toUtc < nowUtc ? toUtc : nowUtc);
    }

    private static DateTime Shift(DateTime time, Period period, int sign) => period.BasePeriod switch
    {
        BasePeriod.Month => time.AddMonths(sign * period.PeriodMultiplier),
        BasePeriod.Year => time.AddYears(sign * period.PeriodMultiplier),
        _ => time + sign * period.Duration,
    };

    /// <summary>Ranges order by start, then by end.</summary>
    public int CompareTo(object obj)
    {
        if (obj is not DateTimeRange other)
            return 1;
        int byFrom = this.From.CompareTo(other.From);
        return byFrom != 0 ? byFrom : this.To.CompareTo(other.To);
    }

    /// <summary>The bounds as short dates in the selected time zone: "from - to".</summary>
    public string ToShortDateString()
    {
        var time = Core.Instance.TimeUtils;
        return time.ConvertFromUTCToSelectedTimeZone(this.From).ToString(time.DateFormatPattern, time.CultureInfo)
            + " - " + time.ConvertFromUTCToSelectedTimeZone(this.To).ToString(time.DateFormatPattern, time.CultureInfo);
    }
}
