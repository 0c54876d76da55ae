using TradingPlatform.BusinessLayer.Utils;

namespace TradingPlatform.BusinessLayer;

/// <summary>A sessions template made of custom sessions in one time zone.</summary>
public partial class CustomSessionsContainer : ISessionsContainer
{
    public string Id { get; }
    public string Name { get; }
    public TimeZone TimeZone { get; }
    public CustomSession[] Sessions { get; }

    public CustomSessionsContainer(string name, TimeZone timeZone, CustomSession[] sessions, string id = null)
    {
        this.Name = name;
        this.TimeZone = timeZone ?? TimeZone.Utc;
        this.Sessions = sessions ?? Array.Empty<CustomSession>();
        this.Id = id ?? Guid.NewGuid().ToString("N");
    }

    public bool ContainsDate(DateTime utc) => !this.GetSessionInterval(utc).IsEmpty;

    public Interval<DateTime> GetSessionInterval(DateTime utc)
    {
        foreach (var session in this.Sessions.Where(s => s.IsActive))
        {
            var interval = session.GetIntervalContaining(utc);
            if (!interval.IsEmpty && !this.IsHoliday(interval.From))
                return interval;
        }
        return Interval<DateTime>.Empty;
    }

    public ISession GetSessionForDate(DateTime utc) =>
        this.Sessions.FirstOrDefault(s => s.IsActive && s.GetIntervalContaining(utc) is var interval && !interval.IsEmpty && !this.IsHoliday(interval.From));

    public override string ToString() => this.Name;
}
