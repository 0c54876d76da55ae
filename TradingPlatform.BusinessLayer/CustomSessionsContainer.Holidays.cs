namespace TradingPlatform.BusinessLayer;

public partial class CustomSessionsContainer
{
    /// <summary>The template's holidays: an active one closes the sessions that open on its date.</summary>
    public CustomHoliday[] Holidays { get; private set; } = Array.Empty<CustomHoliday>();

    /// <summary>A new template without sessions, in UTC.</summary>
    public CustomSessionsContainer(string name)
        : this(name, null, null)
    { }

    public CustomSessionsContainer(string name, TimeZone timeZone, CustomSession[] sessions, CustomHoliday[] holidays, string id = null)
        : this(name, timeZone, sessions, id)
    {
        this.Holidays = holidays ?? Array.Empty<CustomHoliday>();
    }

    /// <summary>Whether an active holiday falls on the local date (in the template's time zone) of the time (UTC).</summary>
    private bool IsHoliday(DateTime utc)
    {
        if (this.Holidays.Length == 0)
            return false;
        var localDate = TimeZoneInfo.ConvertTimeFromUtc(DateTime.SpecifyKind(utc, DateTimeKind.Utc), this.TimeZone.TimeZoneInfo ?? TimeZoneInfo.Utc).Date;
        return this.Holidays.Any(h => h.IsActive && h.Date.Date == localDate);
    }
}
