namespace TradingPlatform.BusinessLayer;

/// <summary>Conversions of times the vendors' sources send.</summary>
public static partial class DateTimeExtensions
{
    /// <summary>A Unix time in milliseconds as a UTC time.</summary>
    public static DateTime AsUnixMillisecondsToDateTime(this long milliseconds) => DateTimeOffset.FromUnixTimeMilliseconds(milliseconds).UtcDateTime;
}
