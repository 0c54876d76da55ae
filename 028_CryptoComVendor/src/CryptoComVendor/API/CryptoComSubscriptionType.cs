/*
 * Enumerates subscription kinds, from public ticker, trade, book and candle feeds to order, user
 * trade and balance feeds.
 */
namespace CryptoComVendor.API
{
    internal enum CryptoComSubscriptionType
    {
        Ticker, Trade, Book, Candlestick,
        Order, UserTrade, Balance
    }
}
