/*
 * Order side strings, uppercase BUY and SELL.
 */
namespace BinanceAPI.Models.Constants;

public static class BinanceSide
{
    public const string BUY = "BUY";
    public const string SELL = "SELL";
}
