namespace TradingPlatform.BusinessLayer;

/// <summary>One trading session of a sessions set: a kind and the times of day (UTC) it opens and closes.</summary>
public interface ISession
{
    string Name { get; }
    SessionType Type { get; }
    TimeSpan OpenTime { get; }
    TimeSpan CloseTime { get; }

    /// <summary>Whether the time of day of the time (UTC) lies in the session.</summary>
    bool ContainsDate(DateTime utc);
}
