namespace TradingPlatform.BusinessLayer;

/// <summary>Session tests by time of day (the chart's session separators): the sessions' open and close
/// times are times of day in UTC.</summary>
public static class SessionTimeExtensions
{
    /// <summary>The time of day (UTC) of a time, as the sessions' open and close times are given.</summary>
    public static TimeSpan GetSessionTimeOfDay(this ISessionsContainer container, DateTime utc)
        => (utc.Kind == DateTimeKind.Local ? utc.ToUniversalTime() : utc).TimeOfDay;

    /// <summary>Whether a time of day (UTC) lies in the session: [open, close), across midnight when the session
    /// closes before it opens.</summary>
    public static bool ContainsTime(this ISession session, TimeSpan timeOfDay)
        => session.OpenTime <= session.CloseTime
            ? timeOfDay >= session.OpenTime && timeOfDay < session.CloseTime
            : timeOfDay >= session.OpenTime || timeOfDay < session.CloseTime;
}
