using System;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// Series based on CashItem and used by ChartOverlays collection to show the current Symbol's history.
    /// </summary>
    public class ChartOverlaySeries : ChartCashItemSeries
    {
        readonly ChartCashItemSeries series;
        public ChartOverlaySeries(Chart chart, CashItem cacheItem, ChartCashItemSeriesSettings settings)
            : base(chart,
                  cacheItem,
                  chart.Model.HistoryFrom,
                  chart.Model.HistoryTo,
                  settings,
                  ChartHistoryRangeMode.Last)
        {
            // The overlay is aligned to the main series and rebuilds its indices whenever the main
            // series recalculates; Dispose removes this handler.
            this.series = (ChartCashItemSeries)chart.mainPriceRenderer.Series;
            this.series.IndexesRecalculated += this.series_IndexesRecalculated;

            RecalculateIndices();
        }

        /// <summary>
        /// recalculates the index list
        /// </summary>
        public override void RecalculateIndices()
        {
            if (series?.CashItem == null)
            {
                return;
            }

            // Copied so the main series' index list is never changed; each entry maps a main bar
            // to an overlay bar or a negative marker.
            var indexList = new List<int>(series.FIndexList.ToArray());
            // Entry 0 is a placeholder; TimeOverrun adds the time for overrun -n at position n.
            var zeroTimes = new List<long>() { 0 };

            // period end calc:
            if (this.series.CashItem.historicalData.Aggregation.TimeScaleType == TimeScaleType.OnNextTick)
            {
                // indices are assigned from the last overlay bar backwards
                var pointIndex = cashItem.historicalData.Count - 1;
                // With 5 main bars and 3 overlay bars, the main indices map to -1, -1, 0, 1, 2.
                for (var i = indexList.Count - 1; i >= 0; i--)
                {
                    indexList[i] = pointIndex;
                    pointIndex--;
                    if (pointIndex < -1)
                    {
                        indexList[i] = -1;
                    }
                }
            }
            else // all the rest history types
            {
                // in the first equivalent bar of the overlay finding the main index by it's start time
                var right = (int)cashItem.historicalData.GetIndexByTime(series.LeftRelativeBorder, SeekOriginHistory.Begin);
                if (right < 0)
                {
                    right = 0;
                }

                // Unmatched main bars get -1, -2, -3 and so on in order, and each time goes into
                // zeroTimes at the same position.
                var overrun = 1; // the number of the invalid overlays' bars at the end of the history

                for (var index = 0; index < indexList.Count; ++index)
                {
                    long overlayLocalTime = 0; // the main bar's time
                    long overlayNextLocalTime = 0; // the main next bar's time
                    series.GetTime(index, ref overlayLocalTime, ref overlayNextLocalTime);
                    if (right >= cashItem.historicalData.Count)
                    {
                        TimeOverrun(index, overlayLocalTime, ref indexList, ref zeroTimes, ref overrun);
                        continue;
                    }

                    var localTimeL = overlayLocalTime; // Left is the time of the main bar
                    var localTimeR = this.cashItem[right].TicksLeft; // the Right is the start of the cash item bar
                    if (DayBasedData)
                    {
                        // Adding half a bar before truncating to the day stops a small time-zone
                        // offset from shifting a bar into the wrong day.
                        localTimeL += RelativePeriodBar / 2L;
                        localTimeL -= localTimeL % TimeSpan.TicksPerDay;
                        localTimeR += RelativePeriodBar / 2L;
                        localTimeR -= localTimeR % TimeSpan.TicksPerDay;
                    }

                    while (localTimeR < localTimeL)
                    {
                        if (right + 1 >= cashItem.historicalData.Count)
                        {
                            break;
                        }
                        right++;
                        localTimeR = cashItem[right].TicksLeft;
                        if (DayBasedData)
                        {
                            localTimeR += RelativePeriodBar / 2L;
                            localTimeR -= localTimeR % TimeSpan.TicksPerDay;
                        }
                    }

                    // Only exact time matches are mapped; right then moves forward so no overlay
                    // bar is used twice.
                    if (localTimeR == localTimeL)
                    {
                        indexList[index] = right++;
                    }
                    else
                    {
                        TimeOverrun(index, overlayLocalTime, ref indexList, ref zeroTimes, ref overrun);
                    }
                }
            }

            this.FIndexList = indexList;
            this.ZeroTimes = zeroTimes;
        }
        public override void RecalcIndicesSmart()
        {
            this.RecalculateIndices();
        }
        public override void Dispose()
        {
            if (this.series != null)
            {
                this.series.IndexesRecalculated -= this.series_IndexesRecalculated;
            }

            base.Dispose();
        }
        private void series_IndexesRecalculated()
        {
            RecalculateIndices();
        }
        private static void TimeOverrun(int index, long time, ref List<int> indexList, ref List<long> zeroTimes, ref int overrun)
        {
            // The negative number is the position of this bar's time in zeroTimes, so the missing
            // bar can still be placed on the time axis.
            indexList[index] = -overrun;
            zeroTimes.Add(time);
            overrun++;
        }
    }
}
