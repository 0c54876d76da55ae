/*
 * Side of an order book level, set by the level 2 converter.
 */
namespace CoinbaseProVendor.API
{
    public enum CoinbaseLevel2Type
    {
        Ask,
        Bid
    }
}
