namespace TradingPlatform.BusinessLayer;

public static class SessionsContainerExtensions
{
    /// <summary>ContainsDate for a UTC time given as ticks.</summary>
    public static bool ContainsDate(this ISessionsContainer container, long utcTicks) => container.ContainsDate(new DateTime(utcTicks, DateTimeKind.Utc));
}
