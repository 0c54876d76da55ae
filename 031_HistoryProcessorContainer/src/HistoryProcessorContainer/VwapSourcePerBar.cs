/*
 * Computes a VWAP over a sliding window of recent bars instead of from the start. For trades, one
 * OtherBarHelper per timestamp collects that time's totals, and the oldest helper's totals are
 * subtracted once the queue outgrows the window. For other data, earlier bar items wait in
 * AddQItems and the sums are rebuilt from them on overflow. Either path writes an entry only when
 * its queue holds exactly OtherBarsInRow elements.
 */
using System.Collections.Generic;
using System;
using TradingPlatform.BusinessLayer;

namespace HistoryProcessorContainer
{
    /// <summary>
    /// VWAP Source Per Bar
    /// </summary>
    internal sealed class VwapSourcePerBar : VwapSourceBase
    {
        private Queue<HistoryProcessorVwap.Models.IVWAPSourceItem> AddQItems;
        private Queue<OtherBarHelper> OtherBarHelperQueue;
        private OtherBarHelper OtherBarHelper;
        /// <summary>
        /// Window length in bars, which must be set before data arrives; with 0, each non-trade
        /// entry reflects only the current item.
        /// </summary>
        public int OtherBarsInRow;

        private HistoryProcessorVwap.Models.IVWAPSourceItem AddedOldItem;
        private double CumulativePriceVolumeSquaredSumm;
        private double CumulativePriceVolumeSquaredPreviousSumm;
        public VwapSourcePerBar(DateTime leftRange,
            DateTime rightRange,
            int idx,
            VwapDataType dataType,
            VwapStdCalculationType calci) : base(leftRange, rightRange, idx, dataType, calci)
        {
            this.AddQItems = new Queue<HistoryProcessorVwap.Models.IVWAPSourceItem>();
            this.OtherBarHelperQueue = new Queue<OtherBarHelper>();
        }

        public override void AddData(HistoryProcessorVwap.Models.IVWAPSourceItem item, bool addToVWAPPlot)
        {
            if (DataType == VwapDataType.Trades)
            {
                AddDataTrades(item, addToVWAPPlot);
                return;
            }
            if (addToVWAPPlot)
            {
                // The first item is queued as is; each later new bar queues the Clone of the last
                // item seen for the bar that just ended.
                if (AddQItems.Count == 0)
                    AddQItems.Enqueue(item);
                else
                    AddQItems.Enqueue((HistoryProcessorVwap.Models.IVWAPSourceItem)AddedOldItem.Clone());

                // Dropping the oldest item makes the incremental sums stale, so they are
                // recomputed from the items left in the queue.
                if (AddQItems.Count > OtherBarsInRow)
                {
                    AddQItems.Dequeue();

                    CumulativeVolumeSumm = 0;
                    CumulativeVolumePricePreviousSumm = 0;
                    CumulativePriceVolumeSquaredSumm = 0;
                    foreach (var addItem in AddQItems)
                    {
                        CumulativeVolumeSumm += addItem.Size;
                        CumulativeVolumePricePreviousSumm += (addItem.Price * addItem.Size);
                        CumulativePriceVolumeSquaredSumm += (addItem.Price * addItem.Price * addItem.Size);
                    }
                }

                CumulativeVolumePricePrevious = CumulativeVolumePricePreviousSumm;
                CumulativeVolumePrevious = CumulativeVolumeSumm;
                CumulativePriceVolumeSquaredPreviousSumm = CumulativePriceVolumeSquaredSumm;
                PriceHighPrevious = PriceHigh;
                PriceLowPrevious = PriceLow;
                CumulativePriceVolumeSquaredPrevious = CumulativePriceVolumeSquared;
            }
            AddedOldItem = item;

            // Example with OtherBarsInRow 0: the queue empties on every bar and the base is 0, so
            // an item of size 4 at price 10 gives sums 4 and 40.
            CumulativeVolumeSumm = CumulativeVolumePrevious + item.Size;
            CumulativeVolumePricePreviousSumm = CumulativeVolumePricePrevious + item.Price * item.Size;
            CumulativePriceVolumeSquaredSumm = CumulativePriceVolumeSquaredPreviousSumm + item.Price * item.Price * item.Size;

            if (PriceHighPrevious < item.Price)
                PriceHigh = item.Price;

            if (PriceLowPrevious > item.Price)
                PriceLow = item.Price;

            if (AddQItems.Count == OtherBarsInRow)
                SetAdd(item);
        }
        private void AddDataTrades(HistoryProcessorVwap.Models.IVWAPSourceItem item, bool addToVWAPPlot)
        {
            // OtherBarHelper is created only when addToVWAPPlot is true, so the first trade must
            // pass true or the accumulation below dereferences null.
            if (addToVWAPPlot)
            {
                // A new helper is opened only when the time changes; a flagged trade at the
                // current helper's time keeps adding to that helper.
                if (OtherBarHelper != null && OtherBarHelper.Time != item.Time)
                {
                    OtherBarHelper = new OtherBarHelper(item.Time);
                    OtherBarHelperQueue.Enqueue(OtherBarHelper);

                    // Subtracting the evicted bar's totals keeps the window sums in step without a
                    // rebuild, and it happens before the current trade is added.
                    if (OtherBarHelperQueue.Count > OtherBarsInRow)
                    {
                        OtherBarHelper removeItem = OtherBarHelperQueue.Dequeue();
                        CumulativeVolumeSumm -= removeItem.CumulativeVolume;
                        CumulativeVolumePricePreviousSumm -= removeItem.CumulativePriceVolume;
                        CumulativePriceVolumeSquaredSumm -= removeItem.CumulativePriceVolumeSquared;
                    }
                }
                else if (OtherBarHelper == null)
                {
                    OtherBarHelper = new OtherBarHelper(item.Time);
                    OtherBarHelperQueue.Enqueue(OtherBarHelper);
                }
            }
            OtherBarHelper.CumulativeVolume += item.Size;
            OtherBarHelper.CumulativePriceVolume += item.Price * item.Size;
            OtherBarHelper.CumulativePriceVolumeSquared += (item.Price * item.Price * item.Size);

            CumulativeVolumeSumm += item.Size;
            CumulativeVolumePricePreviousSumm += item.Price * item.Size;
            CumulativePriceVolumeSquaredSumm += item.Price * item.Price * item.Size;

            // Unlike the non-trade path, these extremes are compared with the current values and
            // never reset, so they span every trade since the start, not just the window.
            if (PriceHigh < item.Price)
                PriceHigh = item.Price;

            if (PriceLow > item.Price)
                PriceLow = item.Price;

            if (OtherBarHelperQueue.Count == OtherBarsInRow)
                SetAdd(item);
        }

        /// <summary>
        /// StandardDeviation defers to the base method, and every other type uses the window's
        /// squared sum, so the band covers the same bars as the VWAP. Example: sizes 1 and 1 at
        /// prices 10 and 12 give a VWAP of 11 and a mean square of (100 + 144) / 2 = 122, so the
        /// variance is 1 and the result is 1.
        /// </summary>
        protected override double SetAdd(HistoryProcessorVwap.Models.IVWAPSourceItem item, double vwapValue)
        {
            if (StdCalculationType == VwapStdCalculationType.StandardDeviation)
                return base.SetAdd(item, vwapValue);

            double variance =
                (CumulativePriceVolumeSquaredSumm / CumulativeVolumeSumm) - vwapValue * vwapValue;

            if (variance < 0)
                variance = 0;

            return Math.Sqrt(variance);
        }
        /// <summary>
        /// After this AddQItems and VWAPs are null, so any later non-trade AddData call throws
        /// NullReferenceException.
        /// </summary>
        public override void Dispose()
        {
            base.Dispose();
            AddQItems.Clear();
            AddQItems = null;
        }
    }
}
