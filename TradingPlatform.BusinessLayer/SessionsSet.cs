namespace TradingPlatform.BusinessLayer;

/// <summary>The sessions of the days of week (or of certain dates) of a sessions container.</summary>
public class SessionsSet
{
    public DayOfWeek[] Days { get; set; }
    public DateTime[] CertainDates { get; set; }
    public Session[] Sessions { get; set; } = Array.Empty<Session>();
}
