/*
 * Open interest history period strings; unlike the bar intervals, the shortest is 5m and the
 * longest is 1d.
 */
namespace BinanceAPI.Models.Constants;

public static class BinanceOpenInterestInterval
{
    public const string MINUTE5 = "5m";
    public const string MINUTE15 = "15m";
    public const string MINUTE30 = "30m";

    public const string HOUR1 = "1h";
    public const string HOUR2 = "2h";
    public const string HOUR4 = "4h";
    public const string HOUR6 = "6h";
    public const string HOUR12 = "12h";

    public const string DAY1 = "1d";
}
