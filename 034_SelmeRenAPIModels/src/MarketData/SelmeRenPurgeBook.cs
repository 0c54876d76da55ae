/*
 * Declares the market data kind enum and a view over a PurgeBook message that exposes only the
 * base Symbol and LocateCode.
 */
using SelmeRen.Streamer.Message.Marketdata;

namespace SelmeRen.API.Models.MarketData
{
    public enum SelmeRenMarketDataType
    {
        /// <summary>
        /// Values run from Quote as 0 through Greeks as 5; the aliases below reuse 0, 2 and 3, so
        /// Quotes == Quote is true.
        /// </summary>
        Quote,
        PriceData,
        Trade,
        OrderBook,
        Limits,
        Greeks,
        // Names the vendor (054) subscribes with.
        Quotes = Quote,
        Trades = Trade,
        Book = OrderBook
    }

    public class SelmeRenPurgeBook : SelmeRenMarketData
    {
        private PurgeBook purgeBook { get; }
        public SelmeRenPurgeBook(PurgeBook purgeBook) : base(purgeBook)
        {
            this.purgeBook = purgeBook;
        }
    }
}
