namespace TradingPlatform.BusinessLayer;

public static partial class DateTimeExtensions
{
    /// <summary>Whole seconds since the Unix epoch (the time is taken as UTC unless it says it is local).</summary>
    public static long ToUnixSeconds(this DateTime dateTime) => dateTime.ToUnixMilliseconds() / 1000;
}
