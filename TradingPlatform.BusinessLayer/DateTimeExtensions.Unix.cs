namespace TradingPlatform.BusinessLayer;

public static partial class DateTimeExtensions
{
    /// <summary>Milliseconds since the Unix epoch (the time is taken as UTC unless it says it is local).</summary>
    public static long ToUnixMilliseconds(this DateTime dateTime)
        => new DateTimeOffset(dateTime.Kind == DateTimeKind.Local ? dateTime.ToUniversalTime() : DateTime.SpecifyKind(dateTime, DateTimeKind.Utc)).ToUnixTimeMilliseconds();
}
