/*
 * Turns mark price quotes into HistoryItemMark items for history storage, keyed by symbol and Mark
 * tick aggregation, and overrides only the base class's conversion and description hooks.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.History;
using TradingPlatform.BusinessLayer.History.Storage;
using HistoryAggregationTick = TradingPlatform.BusinessLayer.HistoryAggregationTick;
using HistoryDescription = TradingPlatform.BusinessLayer.History.Storage.HistoryDescription;
using HistoryItemMark = TradingPlatform.BusinessLayer.HistoryItemMark;

namespace MarketReplayVendor.QuotesSaveManager
{
    internal sealed class MarkQuotesSaveManager : QuotesSaveManager<Mark>
    {
        #region Constructors

        public MarkQuotesSaveManager(string symbolId, HistoryStorage historyStorage)
            : base(symbolId, historyStorage)
        {
        }

        #endregion

        #region Private methods

        /// <summary>
        /// Size is stored as Volume, and the time as its tick count.
        /// </summary>
        protected override IHistoryItem CreateHistoryItem(Mark mark)
        {
            return new HistoryItemMark
            {
                Price = mark.Price,
                Volume = mark.Size,
                TicksLeft = mark.Time.Ticks
            };
        }

        protected override HistoryDescription GetDescription()
        {
            // Mark is the history type that LoadHistory routes to this manager.
            return new HistoryDescription(SymbolId, new HistoryAggregationTick(HistoryType.Mark));
        }

        #endregion
    }
}
