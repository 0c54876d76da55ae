using TradingPlatform.BusinessLayer.Utils;

namespace TradingPlatform.BusinessLayer;

/// <summary>The sessions container of a history without sessions: one session that holds every time.</summary>
public sealed class DefaultSessionsContainer : ISessionsContainer
{
    public static DefaultSessionsContainer Instance { get; } = new();

    public string Id => "Default";
    public string Name => "Default";
    public TimeZone TimeZone => TimeZone.Utc;

    public bool ContainsDate(DateTime utc) => true;

    public Interval<DateTime> GetSessionInterval(DateTime utc) => new(DateTime.MinValue, DateTime.MaxValue);

    public ISession GetSessionForDate(DateTime utc) => null;
}
