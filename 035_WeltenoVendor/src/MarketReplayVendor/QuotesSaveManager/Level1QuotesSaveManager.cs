/*
 * Turns bid/ask quotes into HistoryItemTick items for history storage, keyed by symbol and BidAsk
 * tick aggregation. The replay vendor also feeds it the level 1 quotes generated from each order
 * book in the pre-history pass. Only the conversion and description hooks are overridden.
 */
#region Imports

using EmulatorBasedHelper;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.History.Storage;
using HistoryAggregationTick = TradingPlatform.BusinessLayer.HistoryAggregationTick;
using HistoryDescription = TradingPlatform.BusinessLayer.History.Storage.HistoryDescription;
using HistoryItemTick = TradingPlatform.BusinessLayer.HistoryItemTick;
using Task = System.Threading.Tasks.Task;

#endregion

namespace MarketReplayVendor.QuotesSaveManager
{
    internal sealed class Level1QuotesSaveManager : QuotesSaveManager<Quote>
    {
        #region Constructors

        public Level1QuotesSaveManager(string symbolId, HistoryStorage historyStorage)
            : base(symbolId, historyStorage)
        {
        }

        #endregion
        #region Private methods

        /// <summary>
        /// All four prices and sizes are copied, and the time is kept as a tick count.
        /// </summary>
        protected override IHistoryItem CreateHistoryItem(Quote quote)
        {
            return new HistoryItemTick
            {
                Bid = quote.Bid,
                Ask = quote.Ask,
                BidSize = quote.BidSize,
                AskSize = quote.AskSize,
                TicksLeft = quote.Time.Ticks
            };
        }

        protected override HistoryDescription GetDescription()
        {
            // BidAsk is the history type that LoadHistory routes to this manager.
            return new HistoryDescription(SymbolId, new HistoryAggregationTick(HistoryType.BidAsk));
        }

        #endregion
    }
}
