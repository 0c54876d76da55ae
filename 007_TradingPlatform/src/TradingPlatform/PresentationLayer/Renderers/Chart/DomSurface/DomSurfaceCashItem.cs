/*
 * Creates DOM surface historical data for this cash item and raises that data's initialization,
 * load and cut events as its own. It keeps compressed history per symbol. When the data is
 * disposed, the relays are unsubscribed and its compressed items are stored. Data created later
 * for the same symbol starts from those items.
 */
using System;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.DomSurface
{
    public class DomSurfaceCashItem : CashItem
    {
        /// <summary>
        /// The cache is keyed by symbol. Each later dispose for a symbol replaces its entry, and
        /// ClearCache removes all entries.
        /// </summary>
        private readonly Dictionary<Symbol, List<IHistoryItem>> cachedHistory = new Dictionary<Symbol, List<IHistoryItem>>();

        public event Action Level2DataInitialized;

        public event Action HistoryLoaded;

        public event Action<int> ItemsCutted;

        protected override HistoricalData CreateHistoricalData(HistoryRequestParameters request)
        {
            // When nothing is cached for the symbol, history stays null and is passed to
            // Initialize as null.
            cachedHistory.TryGetValue(request.Symbol, out List<IHistoryItem> history);
            var result = new DomSurfaceHistoricalData(request.Symbol)
            {
                IndicatorCalculationBehavior = IndicatorCalculationBehavior.UseSmartProcessing
            };
            // The handlers are attached before Initialize runs, so any of these events raised
            // during it are already relayed.
            result.Level2DataInitialized += ResultOnLevel2DataInitialized;
            result.HistoryLoaded += ResultOnHistoryLoaded;
            result.ItemsCutted += ResultOnItemsCutted;
            result.Initialize(history);
            return result;
        }

        private void ResultOnItemsCutted(int count)
        {
            ItemsCutted?.Invoke(count);
        }
        private void ResultOnLevel2DataInitialized()
        {
            Level2DataInitialized?.Invoke();
        }

        private void ResultOnHistoryLoaded()
        {
            HistoryLoaded?.Invoke();
        }

        protected override void DisposeHistoricalData(HistoricalData historicalData)
        {
            // Only DomSurfaceHistoricalData is unsubscribed and cached. Other historical data goes
            // straight to the base disposal.
            if (historicalData is DomSurfaceHistoricalData dsHistory)
            {
                dsHistory.Level2DataInitialized -= ResultOnLevel2DataInitialized;
                dsHistory.HistoryLoaded -= ResultOnHistoryLoaded;
                dsHistory.ItemsCutted -= ResultOnItemsCutted;
                // Compression runs before the base disposal is called.
                cachedHistory[dsHistory.Symbol] = dsHistory.Compress();
            }
            base.DisposeHistoricalData(historicalData);
        }

        /// <summary>
        /// Once the cache is cleared, data created later starts with a null history.
        /// </summary>
        public void ClearCache()
        {
            cachedHistory.Clear();
        }
    }
}
