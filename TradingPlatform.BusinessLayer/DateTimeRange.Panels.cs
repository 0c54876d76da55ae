namespace TradingPlatform.BusinessLayer;

/// <summary>The range forms the panels' range pickers use.</summary>
public partial class DateTimeRange
{
    /// <summary>A range of the given length back from now (Backwards), or fixed (Custom) at the current bounds.</summary>
    public DateTimeRange(Period period, DateTimeRangeType type)
        : this(period)
    {
        if (type == DateTimeRangeType.Custom)
            this.SetRange(this.From, this.To);
    }

    /// <summary>A fixed range of the given length ending <paramref name="offset"/> before now (e.g. a day ending a day ago).</summary>
    public DateTimeRange(Period period, Period offset)
        : this(period)
    {
        DateTime to = DateTime.UtcNow - offset.Duration;
        this.SetRange(to - period.Duration, to);
    }

    /// <summary>The bounds as short dates in the selected time zone: "from - to".</summary>
    public string ToShortDateString()
    {
        var time = Core.Instance.TimeUtils;
        return time.ConvertFromUTCToSelectedTimeZone(this.From).ToString(time.DateFormatPattern, time.CultureInfo)
            + " - " + time.ConvertFromUTCToSelectedTimeZone(this.To).ToString(time.DateFormatPattern, time.CultureInfo);
    }
}
