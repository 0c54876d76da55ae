/*
 * Wraps one HistoricalData so chart code can read bars and prices by index, counted from the start
 * of the history, and turns its events into HistoryExpanded and QuoteProcessed. Reload builds new
 * data through overridable hooks and drops it if the request was cancelled. Otherwise it moves the
 * event subscriptions from the old data to the new, records the bar count and only then disposes
 * the old data. NewHistoryItem reports growth from that recorded count to the current one.
 */
using System;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public class CashItem
    {
        /// <summary>
        /// The cash item history
        /// </summary>
        public HistoricalData historicalData;

        /// <summary>
        /// Bar count recorded at the last Reload or new-item event; HistoryExpanded receives it as
        /// the previous count.
        /// </summary>
        private int prevHistoryCount;

        public event ExpandEventDelegate HistoryExpanded;
    
        public event Action<CashItem> QuoteProcessed;

        
        /// <summary>
        /// Returns null when no history is loaded or the index is at or past Count.
        /// </summary>
        public IHistoryItem this[int index] => historicalData==null ? null : index >= historicalData.Count ? null : historicalData[index, SeekOriginHistory.Begin];


        /// <summary>
        /// Out-of-range indexes and missing bars give 0: with 10 bars, both index 10 and index -1
        /// return 0.
        /// </summary>
        public double this[int index, PriceType priceType] => index >= historicalData.Count || index< 0 ? 0 : this[index] != null ? this[index][priceType] : 0;


        public void Reload(HistoryRequestParameters request)
        {
            this.OnBeforeReload(request);
            var newData = this.CreateHistoricalData(request);

            // Cancellation is checked only after the history is built; the new data is then
            // disposed, and the current data and its subscriptions stay as they were.
            if (request.CancellationToken.IsCancellationRequested)
            {
                this.DisposeHistoricalData(newData);
                return;
            }

            var oldData = this.historicalData;
            if (oldData != null)
            {
                // Unsubscribing before the swap keeps events from the replaced data away from
                // these handlers.
                oldData.NewHistoryItem -= this.HistoricalData_NewHistoryItem;
                oldData.HistoryItemUpdated -= this.HistoricalData_HistoryItemUpdated;
            }

            this.historicalData = newData;
            // Derived classes see the new data here, before handlers are attached and before the
            // old data is disposed.
            this.OnApplyHistoricalData();

            this.prevHistoryCount = this.historicalData.Count;

            this.historicalData.NewHistoryItem += this.HistoricalData_NewHistoryItem;
            this.historicalData.HistoryItemUpdated += this.HistoricalData_HistoryItemUpdated;
            // The old data is disposed only after the new data is live; on the first load it is
            // null, which the null-conditional Dispose in the base DisposeHistoricalData
            // tolerates.
            this.DisposeHistoricalData(oldData);
        }


        public string GetTimeToNext()
        {
            return this.historicalData.GetTimeToNextBar();
        }


        protected virtual void OnBeforeReload(HistoryRequestParameters request)
        {
        }


        protected virtual void OnApplyHistoricalData()
        {
        }


        protected virtual void DisposeHistoricalData(HistoricalData historicalData)
        {
            historicalData?.Dispose();
        }


        protected virtual HistoricalData CreateHistoricalData(HistoryRequestParameters request)
        {
            // A null request yields null without calling GetHistory.
            var newData = request?.Symbol.GetHistory(request);

            if (newData != null)
            {
                newData.IndicatorCalculationBehavior = IndicatorCalculationBehavior.OnLoading;
            }

            return newData;
        }

        /// <summary>
        /// Handles the <see cref="HistoricalData.NewHistoryItem" /> event.
        /// </summary>
        protected virtual void HistoricalData_NewHistoryItem(object sender, HistoryEventArgs e)
        {
            // With 500 bars recorded and one bar added, HistoryExpanded receives 500 and 501, and
            // the record becomes 501.
            var newCount = this.historicalData.Count;

            // Expand history
            this.HistoryExpanded?.Invoke(this, prevHistoryCount, newCount);

            this.prevHistoryCount = newCount;
        }

        /// <summary>
        /// Handles the <see cref="HistoricalData.HistoryItemUpdated"/>
        /// </summary>
        protected virtual void HistoricalData_HistoryItemUpdated(object sender, HistoryEventArgs e)
        {
            this.QuoteProcessed?.Invoke(this);
        }
    }
}
