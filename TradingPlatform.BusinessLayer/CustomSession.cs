using TradingPlatform.BusinessLayer.Utils;

namespace TradingPlatform.BusinessLayer;

/// <summary>
/// One session of a sessions template: it opens and closes at times of day (in the template's time zone) on the given
/// days; a close before the open ends the session on the next day.
/// </summary>
public partial class CustomSession
{
    public string Name { get; set; }
    public SessionType Type { get; set; }
    public bool IsActive { get; set; }
    public TimeSpan OpenOffset { get; set; }
    public TimeSpan CloseOffset { get; set; }
    public DayOfWeek[] Days { get; set; } = Array.Empty<DayOfWeek>();

    /// <summary>Today's open and close (UTC), as last worked out by RecalculateOpenCloseTime.</summary>
    public DateTime OpenTime { get; private set; }
    public DateTime CloseTime { get; private set; }

    private TimeZoneInfo timeZoneInfo = TimeZoneInfo.Utc;

    /// <summary>Sets the session's time zone and works out today's open and close in UTC.</summary>
    public void RecalculateOpenCloseTime(TimeZoneInfo timeZone)
    {
        this.timeZoneInfo = timeZone ?? TimeZoneInfo.Utc;
        var today = TimeZoneInfo.ConvertTimeFromUtc(DateTime.UtcNow, this.timeZoneInfo).Date;
        var interval = this.GetInterval(today);
        this.OpenTime = interval.From;
        this.CloseTime = interval.To;
    }

    /// <summary>The session's range (UTC) that holds the time, or an empty range.</summary>
    public Interval<DateTime> GetIntervalContaining(DateTime utc)
    {
        if (!this.IsActive)
            return Interval<DateTime>.Empty;

        var localDate = TimeZoneInfo.ConvertTimeFromUtc(DateTime.SpecifyKind(utc, DateTimeKind.Utc), this.timeZoneInfo).Date;
        foreach (var date in new[] { localDate, localDate.AddDays(-1) })
        {
            if (this.Days != null && !this.Days.Contains(date.DayOfWeek))
                continue;

            var interval = this.GetInterval(date);
            if (interval.Contains(utc))
                return interval;
        }

        return Interval<DateTime>.Empty;
    }

    private Interval<DateTime> GetInterval(DateTime localDate)
    {
        var open = localDate + this.OpenOffset;
        var close = localDate + this.CloseOffset;
        if (close <= open)
            close = close.AddDays(1);

        return new Interval<DateTime>(
            TimeZoneInfo.ConvertTimeToUtc(DateTime.SpecifyKind(open, DateTimeKind.Unspecified), this.timeZoneInfo),
            TimeZoneInfo.ConvertTimeToUtc(DateTime.SpecifyKind(close, DateTimeKind.Unspecified), this.timeZoneInfo));
    }

    public override string ToString() => $"{this.Name} {this.OpenOffset}-{this.CloseOffset}";
}
