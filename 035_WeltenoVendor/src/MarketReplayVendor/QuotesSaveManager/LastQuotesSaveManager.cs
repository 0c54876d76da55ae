/*
 * Turns replayed Last trade quotes into HistoryItemLast items for history storage, keyed by symbol
 * and Last tick aggregation. It overrides only the base class's conversion and description hooks.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.History.Storage;
using HistoryAggregationTick = TradingPlatform.BusinessLayer.HistoryAggregationTick;
using HistoryDescription = TradingPlatform.BusinessLayer.History.Storage.HistoryDescription;
using HistoryItemLast = TradingPlatform.BusinessLayer.HistoryItemLast;

namespace MarketReplayVendor.QuotesSaveManager
{
    internal sealed class LastQuotesSaveManager : QuotesSaveManager<Last>
    {
        #region Constructors

        public LastQuotesSaveManager(string symbolId, HistoryStorage historyStorage)
            : base(symbolId, historyStorage)
        {
        }

        #endregion

        #region Private methods

        /// <summary>
        /// Size becomes the item's Volume, and the quote's time is stored as its tick count.
        /// </summary>
        protected override IHistoryItem CreateHistoryItem(Last quote)
        {
            return new HistoryItemLast
            {
                Price = quote.Price,
                Volume = quote.Size,
                TicksLeft = quote.Time.Ticks,
                AggressorFlag = quote.AggressorFlag
            };
        }

        protected override HistoryDescription GetDescription()
        {
            // Last is the history type that LoadHistory routes to this manager.
            return new HistoryDescription(SymbolId, new HistoryAggregationTick(HistoryType.Last));
        }

        #endregion
    }
}
