/*
 * Rate limit interval units as uppercase strings, from second to day.
 */
namespace BinanceAPI.Models.Constants;

public static class BinanceRateLimitInterval
{
    public const string SECOND = "SECOND";
    public const string MINUTE = "MINUTE";
    public const string DAY = "DAY";
}
