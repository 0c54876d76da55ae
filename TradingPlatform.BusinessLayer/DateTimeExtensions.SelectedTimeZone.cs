namespace TradingPlatform.BusinessLayer;

public static partial class DateTimeExtensions
{
    /// <summary>A UTC time in the time zone the user selected (as the platform shows times).</summary>
    public static DateTime ToSelectedTimeZone(this DateTime utc) => Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(utc);
}
