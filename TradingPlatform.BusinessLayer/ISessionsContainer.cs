using TradingPlatform.BusinessLayer.Utils;

namespace TradingPlatform.BusinessLayer;

/// <summary>A set of trading sessions (a sessions template) in a time zone.</summary>
public partial interface ISessionsContainer
{
    string Id { get; }
    string Name { get; }
    TimeZone TimeZone { get; }

    /// <summary>Whether the time (UTC) lies in one of the active sessions.</summary>
    bool ContainsDate(DateTime utc);

    /// <summary>Whether the time (DateTime ticks, UTC) lies in one of the active sessions.</summary>
    bool ContainsDate(long ticks) => this.ContainsDate(new DateTime(ticks, DateTimeKind.Utc));

    /// <summary>The range (UTC) of the active session that holds the time, or an empty range.</summary>
    Interval<DateTime> GetSessionInterval(DateTime utc);

    /// <summary>The active session that holds the time (UTC), or null; the same object for every time it holds.</summary>
    ISession GetSessionForDate(DateTime utc);
}
