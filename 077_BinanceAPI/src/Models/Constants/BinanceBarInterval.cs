/*
 * Kline interval strings passed as the interval argument of candlestick requests.
 */
namespace BinanceAPI.Models.Constants;

public static class BinanceBarInterval
{
    public const string MINUTE1 = "1m";
    public const string MINUTE3 = "3m";
    public const string MINUTE5 = "5m";
    public const string MINUTE15 = "15m";
    public const string MINUTE30 = "30m";

    public const string HOUR1 = "1h";
    public const string HOUR2 = "2h";
    public const string HOUR4 = "4h";
    public const string HOUR6 = "6h";
    public const string HOUR8 = "8h";
    public const string HOUR12 = "12h";

    public const string DAY1 = "1d";
    public const string DAY3 = "3d";

    public const string WEEK1 = "1w";

    /// <summary>
    /// A capital M means one month and differs from a lowercase m for minutes, so these strings are
    /// case-sensitive.
    /// </summary>
    public const string MONTH1 = "1M";
}
