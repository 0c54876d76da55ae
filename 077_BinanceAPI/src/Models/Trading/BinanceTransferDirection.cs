/*
 * Transfer direction codes as integers 1 to 4 between spot and the two futures wallets.
 */
namespace BinanceAPI.Models.Trading;

public static class BinanceTransferDirection
{
    public const int FROM_SPOT_TO_USDT_FUTURES = 1;
    public const int FROM_USDT_FUTURES_TO_SPOT = 2;
    public const int FROM_SPOT_TO_COIN_FUTURES = 3;
    public const int FROM_COIN_FUTURES_TO_SPOT = 4;
}
