/*
 * Rate limit category strings reported with exchange limits.
 */
namespace BinanceAPI.Models.Constants;

public static class BinanceRateLimitType
{
    public const string REQUEST_WEIGHT = "REQUEST_WEIGHT";
    public const string ORDERS = "ORDERS";
    public const string RAW_REQUESTS = "RAW_REQUESTS";
}
