/*
 * Maps a cash item's historical bars onto chart screen positions and back, and builds the
 * per-frame render data for the visible range. Assigning CashItem subscribes to history and quote
 * events and runs RecalculateIndices, which builds FIndexList (screen position to history index,
 * or a negative reference into ZeroTimes for a generated empty bar), ZeroTimes and the dataBlocks
 * runs used for time lookups; OnHistoryExpanded later either rebuilds them or appends one bar
 * through RecalcIndicesSmart. GetTime, FindIntervalExactly and FindTimeExactly convert between
 * screen indexes and times using these lists and the border fields. CacheScreenData calls
 * Symbol_Recalc to set the relative and log basis, reads values through GetValue, marks date and
 * session separators, attaches volume analysis clusters and then swaps in a new ChartScreenData.
 * Cluster aggregation is precomputed on a background task into a lock-guarded cache keyed by bar
 * open time.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    using BusinessLayer;
    using BusinessLayer.Presentation;
    using System;
    using System.Collections.Generic;
    using System.Globalization;
    using System.Linq;
    using System.Threading;
    using System.Threading.Tasks;

    public partial class ChartCashItemSeries : ChartBaseSeries
    {
        #region Events

        /// <summary>
        /// Raised from the finally block of RecalculateIndices, so subscribers hear of every full
        /// rebuild, including one that returned early on empty history or failed and was logged;
        /// the incremental RecalcIndicesSmart path does not raise it.
        /// </summary>
        public event Action IndexesRecalculated;

        #endregion

        #region Fields

        #region Private

        /// <summary>
        /// History size above which a one-bar expansion is handled by appending in
        /// RecalcIndicesSmart instead of rebuilding every list.
        /// </summary>
        private const int SmartRecalcMinCount = 10000;
        /// <summary>
        /// Smallest cluster cell height, in the same units as yScale times price, that
        /// CalcForcedAggregationLevel accepts before it stops multiplying the aggregation level.
        /// </summary>
        private const int MinVolumeAnalysisCellHeight = 4;

        private Chart chart;
        private bool _disposed;

        /// <summary>
        /// Absolute period length in ticks, refreshed by the CashItem setter and reset to 1 when
        /// the item is cleared; FindIntervalBinary divides by it in its last fallback.
        /// </summary>
        private double periodTicks = 1.0d;

        /// <summary>
        /// One entry per screen position: a value of 0 or more is a history index, a negative value
        /// -k marks a generated empty bar whose open time is ZeroTimes[k]. Replaced as a whole by
        /// RecalculateIndices, appended to in place by RecalcIndicesSmart.
        /// </summary>
        public List<int> FIndexList = new List<int>();
        /// <summary>
        /// Open times of generated empty bars, addressed by the negated FIndexList entry; slot 0 is
        /// a placeholder so that the first empty bar gets -1 and no empty bar collides with history
        /// index 0.
        /// </summary>
        public List<long> ZeroTimes = new List<long>();

        /// <summary>
        /// Set to 0 when the period reports -1 ticks; 0 marks a timeline without a fixed bar
        /// length, which disables hole blocks in the non-empty-bar build and is the divisor
        /// FindBlockBinary uses for linear charts.
        /// </summary>
        public long RelativePeriodBar = 1; //Period in ticks

        /// <summary>
        /// Absolute period in ticks, raised to a fixed floor on non-linear timelines; used as the
        /// step for extrapolating positions and times left of the first bar and right of the last
        /// one.
        /// </summary>
        private long trueTickValue = 1L;
        /// <summary>
        /// Runs of consecutive screen positions, each with its first index and start time, appended
        /// in non-decreasing time order so FindBlockBinary can binary search them; a block flagged
        /// IsHole marks a gap that is not drawn as bars.
        /// </summary>
        public List<ChartCashItemSeriesDataBlock> dataBlocks = new List<ChartCashItemSeriesDataBlock>();

        /// <summary>
        /// Render data for the last cached screen range; CacheScreenData builds a new instance and
        /// assigns it only after the whole range is processed.
        /// </summary>
        public ChartCashItemSeriesCacheScreenDataStorage ChartScreenData = new ChartCashItemSeriesCacheScreenDataStorage();

        private bool calcTimeSeparators = true;

        private int forcedMultiplier = 1;
        /// <summary>
        /// ClusterProcessor per bar, keyed by the bar's open time in ticks; filled by the
        /// background task and read by CacheScreenData, so every access locks the dictionary
        /// itself.
        /// </summary>
        private Dictionary<long, ClusterProcessor> volumeAnalysisDataRecalculatedCache = new Dictionary<long, ClusterProcessor>();

        /// <summary>
        /// Tick size, custom step and history count seen on the previous cache pass; a change in
        /// any of them restarts the background cluster recalculation.
        /// </summary>
        private double volumeAnalysisTickSize2;
        private double volumeAnalysisCStep2;
        private int volumeAnalysisCount2;
        /// <summary>
        /// Cancels the previous background cluster recalculation when a new one is started.
        /// </summary>
        private CancellationTokenSource cts;

        #endregion

        #region Protected

        protected CashItem cashItem;

        /// <summary>
        /// When false, every history expansion goes through the full RecalculateIndices.
        /// </summary>
        protected bool UseRecalcIndicesSmart = true;

        #endregion

        /// <summary>
        /// Set to force one more background cluster recalculation on the next cache pass even if
        /// tick size, step and count are unchanged; cleared when that recalculation is started.
        /// </summary>
        public bool NeedRecalculateVolumeAnalysis;

        #endregion

        #region Constructors

        public ChartCashItemSeries(Chart chart, CashItem newCashItem, DateTime from, DateTime to, ChartCashItemSeriesSettings settings, ChartHistoryRangeMode customRange)
        {
            this.chart = chart;

            this.From = @from;
            this.To = to;
            this.settings = settings;
            this.RangeMode = customRange;
            // Assigned last because the CashItem setter calls RecalculateIndices, which reads
            // From, To, settings and RangeMode.
            this.CashItem = newCashItem;
        }

        #endregion

        #region Properties

        /// <summary>
        /// Setting this moves the event subscriptions to the new item, derives the period fields
        /// and timeline flags from its aggregation and rebuilds the index lists; null clears the
        /// subscriptions and resets periodTicks to 1.
        /// </summary>
        public CashItem CashItem
        {
            get
            {
                return cashItem;
            }
            set
            {
                if (cashItem != null)
                {
                    // Detaching from the old item first keeps its history and quote events from
                    // reaching this series after the switch.
                    cashItem.HistoryExpanded -= OnHistoryExpanded;
                    cashItem.QuoteProcessed -= OnQuoteProcessed;
                }

                cashItem = value;

                if (cashItem != null)
                {
                    cashItem.HistoryExpanded += OnHistoryExpanded;
                    cashItem.QuoteProcessed += OnQuoteProcessed;
                    RelativePeriodBar = cashItem.historicalData.Aggregation.GetPeriod.Ticks;

                    // A period of -1 ticks is treated as having no fixed bar length, which makes
                    // NonLinearTimeline true below.
                    if (RelativePeriodBar == -1)
                    {
                        RelativePeriodBar = 0;
                    }

                    trueTickValue = Math.Abs(cashItem.historicalData.Aggregation.GetPeriod.Ticks);
                    // Computed before RecalculateIndices because the rebuild branches on
                    // DayBasedData and the smart path relies on RelativePeriodBar.
                    NonLinearTimeline = RelativePeriodBar == 0 || cashItem.historicalData.Aggregation.TimeScaleType == TimeScaleType.Ticks;
                    DayBasedData = !NonLinearTimeline && cashItem.historicalData.Aggregation.GetPeriod >= Period.DAY1 && cashItem.historicalData.Aggregation.GetPeriod.BasePeriod != BasePeriod.Range;

                    // Keeps the extrapolation step from being tiny on tick or variable-length
                    // charts; a 1-tick period, for example, is raised to 100000000.
                    if (NonLinearTimeline && trueTickValue < 100000000)
                    {
                        trueTickValue = 100000000L;
                    }

                    // Runs after the flags above are set, so the new lists match the new
                    // aggregation.
                    RecalculateIndices();

                    periodTicks = Math.Abs(cashItem.historicalData.Aggregation.GetPeriod.Ticks);
                }
                else
                {
                    periodTicks = 1;
                }
            }
        }

        /// <summary>
        /// Counts screen positions, generated empty bars included, not history items.
        /// </summary>
        public override int Count => FIndexList.Count;

        public int HistoricalDataCount => CashItem?.historicalData?.Count ?? 0;

        /// <summary>
        /// True when bars have no fixed length (period ticks -1 or a tick time scale); time to
        /// index conversion then interpolates inside each bar's own span instead of using blocks.
        /// </summary>
        public bool NonLinearTimeline;

        /// <summary>
        /// Open time of the first bar kept by the last rebuild and close time of the last one;
        /// positions outside this range are extrapolated with trueTickValue.
        /// </summary>
        public long LeftRelativeBorder;
        public long RightRelativeBorder;
        public DateTime From;
        public DateTime To;

        public bool CalcTimeSeparators
        {
            get => calcTimeSeparators;
            set => calcTimeSeparators = value;
        }

        /// <summary>
        /// When true, CacheScreenData converts only the first timed bar to the chart time zone and
        /// reuses that offset for the rest of the range.
        /// </summary>
        protected virtual bool FastTimeConverting => false;

        /// <summary>
        /// True for linear timelines at one day or longer that are not range-based; overlapping and
        /// touching days then start new blocks.
        /// </summary>
        protected bool DayBasedData;

        /// <summary>
        /// In Custom mode bars at or after To are skipped; in other modes they stay on the chart.
        /// </summary>
        public ChartHistoryRangeMode RangeMode;

        public ChartCashItemSeriesSettings settings;

        #endregion

        #region Methods

        #region Recalculations

        /// <summary>
        /// Rebuilds FIndexList, ZeroTimes, dataBlocks and both borders from the whole history,
        /// walking every item once in time order. Results go into local lists and are assigned to
        /// the fields together at the end, so a failure midway leaves the previous mapping in
        /// place.
        /// </summary>
        public virtual void RecalculateIndices()
        {
            try
            {
                // Returning here still runs the finally block, so IndexesRecalculated fires and
                // the old lists remain unchanged.
                if (cashItem.historicalData.Count == 0)
                {
                    return;
                }

                var indexList = new List<int>();
                var zeroTimes = new List<long>();
                // Reserves ZeroTimes slot 0; see the field comment.
                zeroTimes.Add(0);
                var dataBlocks = new List<ChartCashItemSeriesDataBlock>();
                long borderFrom = 0;
                long borderTo = 0;
                // Gaps shorter than this many missing bars are filled with empty bars when
                // ShowEmptyBars is on; longer gaps become a single hole block.
                var threshold = ThresholdValue(cashItem);

                // Non-tick periods floor From to the period, so the bar that contains From is
                // kept; with 1-hour bars and From at 10:40 the first kept bar opens at 10:00.
                var fromFloored = cashItem.historicalData.Aggregation.GetPeriod.BasePeriod == BasePeriod.Tick ? From.Ticks : From.FloorTo(cashItem.historicalData.Aggregation.GetPeriod.Duration).Ticks;
                long tto = To.Ticks;
                // May adjust both bounds by reference before they are used to filter bars.
                Utils.ProcessDateInterval(ref fromFloored, ref tto, cashItem, null, false, RangeMode == ChartHistoryRangeMode.Custom);
                var tmpItem = cashItem[0];
                // Width of the first history bar, used to space generated empty bars; this local
                // hides the periodTicks field.
                long periodTicks = tmpItem != null ? tmpItem.TicksRight - tmpItem.TicksLeft : 0;
                ChartCashItemSeriesDataBlock currentBlock = null;
                int currentIndex = 0;

                // Two passes with the same filtering: this one may insert generated empty bars
                // into gaps, the else branch only records gap positions as hole blocks.
                if (settings.ShowEmptyBars)
                {
                    IHistoryItem prevItem = null;

                    for (int i = 0; i < cashItem.historicalData.Count; i++)
                    {
                        var item = cashItem[i];
                        var itemTL = item.TicksLeft;
                        var itemTR = item.TicksRight;
                        var prevData = prevItem?.TicksRight ?? 0;

                        if (itemTL < fromFloored)
                        {
                            continue;
                        }
                        // One-tick charts keep a bar exactly at To; other periods exclude it.
                        // Outside Custom mode the bar is kept anyway.
                        if (cashItem.historicalData.Aggregation.GetPeriod == Period.TICK1 ? itemTL > tto : itemTL >= tto)
                        {
                            if (RangeMode == ChartHistoryRangeMode.Custom)
                            {
                                continue;
                            }
                        }

                        // The first kept bar fixes LeftRelativeBorder.
                        if (borderFrom == 0)
                        {
                            borderFrom = itemTL;
                        }

                        borderTo = itemTR;

                        // A gap exists when the previous bar closed before this one opens.
                        if (prevItem != null && prevData < itemTL)
                        {
                            // Number of whole bars missing between the two opens; see
                            // ThresholdValue for a worked case.
                            int diff = ThresholdValue(cashItem.historicalData.Aggregation, cashItem.historicalData.Aggregation.GetPeriod, prevItem, item);
                            bool fillHoleCondition = true;

                            if ((diff < threshold) || !fillHoleCondition)
                            {
                                // Example: previous bar 10:00 to 10:05, this bar opens 10:20,
                                // 5-minute width: diff is 3 and empty bars at 10:05, 10:10 and
                                // 10:15 are inserted with indexes -1, -2, -3 when they are the
                                // first generated ones.
                                if (diff > 0)
                                {
                                    // A block starts at the first empty bar's position; its time
                                    // is this real bar's open time.
                                    currentBlock = new ChartCashItemSeriesDataBlock(currentIndex, itemTL);
                                    dataBlocks.Add(currentBlock);

                                    for (int j = 0; j < diff; j++)
                                    {
                                        var dataTime = prevData + j * periodTicks;
                                        zeroTimes.Add(dataTime);
                                        // Negative index of the ZeroTimes slot just added.
                                        indexList.Add((zeroTimes.Count - 1) * -1);
                                        currentIndex++;
                                    }

                                    // Clearing the block makes the real bar below start its own
                                    // block after the empty bars.
                                    currentBlock = null;
                                }
                                else if (DayBasedData)
                                {
                                    // No whole bar is missing on a day chart, so the gap is marked
                                    // as a hole on the previous bar's position starting at its
                                    // close time.
                                    currentBlock = new ChartCashItemSeriesDataBlock(currentIndex - 1, prevData) { IsHole = true };
                                    dataBlocks.Add(currentBlock);
                                    currentBlock = null;
                                }
                            }
                            else
                            {
                                // Gap too long to fill: a hole block is placed at the coming bar's
                                // position, starting at the previous close, so the empty span
                                // collapses to one index.
                                currentBlock = new ChartCashItemSeriesDataBlock(currentIndex, prevData) { IsHole = true };
                                dataBlocks.Add(currentBlock);
                                currentBlock = null;
                            }
                        }
                        else if (DayBasedData && prevItem != null && prevData > itemTL)
                        {
                            currentBlock = null;
                        }
                        else if (cashItem.historicalData.Aggregation.GetPeriod.BasePeriod == BasePeriod.Session || cashItem.historicalData.Aggregation.GetPeriod.BasePeriod == BasePeriod.Custom)
                        {
                            currentBlock = null;
                        }

                        // A real bar with no current block opens one at its own position and open
                        // time; otherwise it extends the current block.
                        if (currentBlock == null)
                        {
                            currentBlock = new ChartCashItemSeriesDataBlock(currentIndex, itemTL);
                            dataBlocks.Add(currentBlock);
                        }

                        indexList.Add(i);
                        currentIndex++;
                        prevItem = item;
                    }
                }
                else
                {
                    IHistoryItem prevItem = null;

                    for (int i = 0; i < cashItem.historicalData.Count; i++)
                    {
                        var item = cashItem[i];
                        var itemTL = item.TicksLeft;
                        var itemTR = item.TicksRight;
                        var prevData = prevItem?.TicksRight ?? 0;

                        if (itemTL < fromFloored)
                        {
                            continue;
                        }

                        if (cashItem.historicalData.Aggregation.GetPeriod == Period.TICK1 ? itemTL > tto : itemTL >= tto)
                        {
                            if (RangeMode == ChartHistoryRangeMode.Custom)
                            {
                                continue;
                            }
                        }

                        if (borderFrom == 0)
                        {
                            borderFrom = itemTL;
                        }

                        // A zero close time does not move RightRelativeBorder.
                        if (itemTR != 0)
                        {
                            borderTo = itemTR;
                        }

                        // Without empty bars the gap becomes a hole block on the previous bar's
                        // position, but only for a fixed bar length; on a non-linear timeline gaps
                        // leave no block.
                        if (prevItem != null && prevData < itemTL && RelativePeriodBar != 0)
                        {
                            currentBlock = new ChartCashItemSeriesDataBlock(currentIndex - 1, prevData) { IsHole = true };
                            dataBlocks.Add(currentBlock);
                            currentBlock = null;
                        }
                        else if (DayBasedData && prevItem != null && prevData > itemTR)
                        {
                            currentBlock = null;
                        }
                        else if (cashItem.historicalData.Aggregation.GetPeriod.BasePeriod == BasePeriod.Session || cashItem.historicalData.Aggregation.GetPeriod.BasePeriod == BasePeriod.Custom)
                        {
                            currentBlock = null;
                        }

                        if (currentBlock == null)
                        {
                            currentBlock = new ChartCashItemSeriesDataBlock(currentIndex, itemTL);
                            dataBlocks.Add(currentBlock);
                        }

                        indexList.Add(i);
                        currentIndex++;
                        prevItem = item;
                    }
                }

                // All five results are published together; the last kept bar's close time becomes
                // RightRelativeBorder.
                FIndexList = indexList;
                ZeroTimes = zeroTimes;
                LeftRelativeBorder = borderFrom;
                RightRelativeBorder = borderTo;
                this.dataBlocks = dataBlocks;
            }
            catch (Exception ex)
            {
                // Errors are logged and swallowed; the fields keep the values assigned before the
                // failure.
                Core.Instance.Loggers.Log(ex);
            }
            finally
            {
                OnIndexesRecalculated();
            }
        }

        /// <summary>
        /// Appends only the newest history item to the existing lists, using the same gap,
        /// threshold and block rules as the full rebuild for that single bar. It mutates
        /// FIndexList, ZeroTimes and dataBlocks in place, does not move LeftRelativeBorder and does
        /// not raise IndexesRecalculated.
        /// </summary>
        public virtual void RecalcIndicesSmart()
        {
            try
            {
                // These are the live lists, not copies, so every Add below changes the published
                // mapping directly.
                var indexesOfElements = FIndexList;
                var zeroTimes = ZeroTimes;
                var dataBlocks = this.dataBlocks;
                var threshold = ThresholdValue(cashItem);
                // Unlike the full rebuild, the start bound here is not floored to the period
                // before filtering.
                long borderFrom = From.Ticks;
                long tto = To.Ticks;
                Utils.ProcessDateInterval(ref borderFrom, ref tto, cashItem, null, false, RangeMode == ChartHistoryRangeMode.Custom);
                var tmpItem = cashItem[0];
                long periodTicks = tmpItem != null ? tmpItem.TicksRight - tmpItem.TicksLeft : 0;
                ChartCashItemSeriesDataBlock currentBlock = null;
                int currentIndex = 0;

                // The next position is taken as one past the left index of the last block; with no
                // blocks it starts at 0.
                if (dataBlocks.Count > 0)
                {
                    currentIndex = dataBlocks[dataBlocks.Count - 1].LeftIndex + 1;
                }

                // Only the last history item is considered, since the caller invokes this when
                // exactly one item was added.
                int index = cashItem.historicalData.Count - 1;
                var currItem = cashItem[cashItem.historicalData.Count - 1];
                // The last screen position is always a real bar, so it is the bar before the new one.
                var prevItem = indexesOfElements.Count > 0 && indexesOfElements[indexesOfElements.Count - 1] >= 0 ? cashItem[indexesOfElements[indexesOfElements.Count - 1]] : null;
                long currTL = currItem.TicksLeft;
                long currTR = currItem.TicksRight;
                // Close time of the previous bar, so prevData < currTL holds when there is a gap.
                var prevData = prevItem != null ? prevItem.TicksRight : 0;

                if (settings.ShowEmptyBars)
                {
                    // An item outside the requested range leaves every list and
                    // RightRelativeBorder untouched.
                    if (currTL < borderFrom)
                    {
                        return;
                    }

                    if (cashItem.historicalData.Aggregation.GetPeriod == Period.TICK1 ? currTL > tto : currTL >= tto)
                    {
                        if (RangeMode == ChartHistoryRangeMode.Custom)
                        {
                            return;
                        }
                    }

                    if (prevItem != null && prevData < currTL)
                    {
                        int diff = ThresholdValue(cashItem.historicalData.Aggregation, cashItem.historicalData.Aggregation.GetPeriod, prevItem, currItem);
                        bool fillHoleCondition = true;

                        if ((diff < threshold) || !fillHoleCondition)
                        {
                            if (diff > 0)
                            {
                                currentBlock = new ChartCashItemSeriesDataBlock(currentIndex, currTL);
                                dataBlocks.Add(currentBlock);

                                for (int i = 0; i < diff; i++)
                                {
                                    var dataTime = prevData + i * periodTicks;
                                    zeroTimes.Add(dataTime);
                                    indexesOfElements.Add((zeroTimes.Count - 1) * -1);
                                    currentIndex++;
                                }

                                currentBlock = null;
                            }
                            else if (DayBasedData)
                            {
                                currentBlock = new ChartCashItemSeriesDataBlock(currentIndex - 1, prevData) { IsHole = true };
                                dataBlocks.Add(currentBlock);
                                currentBlock = null;
                            }
                        }
                        else
                        {
                            currentBlock = new ChartCashItemSeriesDataBlock(currentIndex, prevData) { IsHole = true };
                            dataBlocks.Add(currentBlock);
                            currentBlock = null;
                        }
                    }
                    else if (DayBasedData && prevItem != null && prevData > currTL)
                    {
                        currentBlock = null;
                    }
                    else if (cashItem.historicalData.Aggregation.GetPeriod.BasePeriod == BasePeriod.Session || cashItem.historicalData.Aggregation.GetPeriod.BasePeriod == BasePeriod.Custom)
                    {
                        currentBlock = null;
                    }

                    if (currentBlock == null)
                    {
                        currentBlock = new ChartCashItemSeriesDataBlock(currentIndex, currTL);
                        dataBlocks.Add(currentBlock);
                    }

                    // The new real bar is added at the end; currentIndex is not advanced
                    // afterwards because no further item is handled.
                    indexesOfElements.Add(index);
                }
                else
                {
                    if (currTL < borderFrom)
                    {
                        return;
                    }

                    if (cashItem.historicalData.Aggregation.GetPeriod == Period.TICK1 ? currTL > tto : currTL >= tto)
                    {
                        if (RangeMode == ChartHistoryRangeMode.Custom)
                        {
                            return;
                        }
                    }

                    // Same rule as the full rebuild without empty bars: a gap on a fixed-length
                    // timeline records a hole on the previous position.
                    if (prevItem != null && prevData < currTL && RelativePeriodBar != 0)
                    {
                        currentBlock = new ChartCashItemSeriesDataBlock(currentIndex - 1, prevData) { IsHole = true };
                        dataBlocks.Add(currentBlock);
                        currentBlock = null;
                    }
                    else if (DayBasedData && prevItem != null && prevData > currTL)
                    {
                        currentBlock = null;
                    }
                    else if (cashItem.historicalData.Aggregation.GetPeriod.BasePeriod == BasePeriod.Session || cashItem.historicalData.Aggregation.GetPeriod.BasePeriod == BasePeriod.Custom)
                    {
                        currentBlock = null;
                    }

                    if (currentBlock == null)
                    {
                        currentBlock = new ChartCashItemSeriesDataBlock(currentIndex, currTL);
                        dataBlocks.Add(currentBlock);
                    }

                    indexesOfElements.Add(index);
                }
                // Reached only when the bar was appended; the early returns above skip it.
                RightRelativeBorder = currTR;
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }

        /// <summary>
        /// Scans history from the end and returns the newest item that passes the same From/To and
        /// RangeMode filter as the rebuilds, or null when none does or history is empty; it uses
        /// the raw From and To without ProcessDateInterval.
        /// </summary>
        private IHistoryItem GetLastEntryInRequestedInterval()
        {
            int count = cashItem.historicalData.Count;

            if (count == 0)
            {
                return null;
            }

            var from = From.Ticks;
            var to = To.Ticks;

            for (int i = count - 1; i >= 0; i--)
            {
                var item = cashItem[i];
                var tl = item.TicksLeft;

                if (tl < from)
                {
                    continue;
                }

                if (cashItem.historicalData.Aggregation.GetPeriod == Period.TICK1 ? tl > to : tl >= to)
                {
                    if (RangeMode == ChartHistoryRangeMode.Custom)
                    {
                        continue;
                    }
                }

                return item;
            }

            return null;
        }

        #endregion

        #region GetValue

        /// <summary>
        /// Maps a screen position to a history value for the price column given as level; generated
        /// empty bars, positions out of range and an empty history give 0.
        /// </summary>
        public override double GetValue(int index, int level)
        { //level is num of column in data matrix
            var result = 0.0;

            if (cashItem == null || cashItem.historicalData.Count == 0)
            {
                return result;
            }

            // The level is cast directly to PriceType, so callers pass PriceType values or raw
            // column numbers.
            var priceType = (PriceType)level;
            index = GetIndex(index);

            if (index < 0)
            {
                result = 0;
            }
            else
            {
                result = cashItem[index, priceType];

                // Volume columns are returned raw; price columns go through the relative or log
                // converter whose basis Symbol_Recalc set, so Symbol_Recalc has to run before a
                // screen pass reads values.
                if (priceType != PriceType.Volume && priceType != PriceType.QuoteAssetVolume && priceType != PriceType.VolumeUSD)
                {
                    switch (settings.DataType)
                    {
                        case ChartCashItemSeriesDataType.Relative:
                        {
                            result = settings.relativeDataConverter.Calculate(result);
                        }
                        break;
                        case ChartCashItemSeriesDataType.Log:
                        {
                            result = settings.logDataConverter.Calculate(result);
                        }
                        break;
                    }
                }
            }

            return result;
        }

        #endregion

        /// <summary>
        /// Counts the whole periods missing between two bar opens, clamped at 0, and gives 0 on a
        /// tick time scale. Example with 5-minute bars: opens at 10:00 and 10:20 give (20 - (0 +
        /// 5)) / 5 = 3; opens at 10:00 and 10:08 give 3 / 5 = 0 by integer division.
        /// </summary>
        private static int ThresholdValue(HistoryAggregation aggregation, Period period, IHistoryItem prevItem, IHistoryItem item)
        {
            if (aggregation.TimeScaleType == TimeScaleType.Ticks)
            {
                return 0;
            }

            var tmp = period.Ticks;
            var tmpDif = (item.TicksLeft - (prevItem.TicksLeft + tmp)) / tmp;

            return (int)(tmpDif > 0 ? tmpDif : 0);
        }

        /// <summary>
        /// Exactly returns the raw FIndexList entry, negative for a generated empty bar;
        /// ExactlyOrNearestNonEmpty moves right to the next real bar. Both return -1 for a position
        /// out of range, and the nearest mode also when no real bar follows.
        /// </summary>
        public int GetIndex(int index, ChartCashItemSeriesGetIndexType getIndexType = ChartCashItemSeriesGetIndexType.Exactly)
        {
            if (getIndexType == ChartCashItemSeriesGetIndexType.Exactly)
            {
                if (index < 0 || index >= FIndexList.Count)
                {
                    return -1;
                }

                return FIndexList[index];
            }
            else
            {
                if (index < 0 || index >= FIndexList.Count)
                {
                    return -1;
                }

                var indx = FIndexList[index];

                // Example: entries [5, -1, -2, 6] and index 1 step to position 3 and return 6.
                if (indx < 0)
                {
                    while (indx < 0)
                    {
                        index++;

                        if (index >= FIndexList.Count)
                        {
                            return -1;
                        }

                        indx = FIndexList[index];
                    }

                    return indx;
                }
                else
                {
                    return indx;
                }
            }
        }

        /// <summary>
        /// Largest gap, in missing bars, that the ShowEmptyBars rebuild fills with empty bars.
        /// Intraday periods get the number of bars in 24 hours (1 hour gives 24, 5 minutes gives
        /// 288), day to month periods get Period.MONTH1 divided by the period, month and longer get
        /// 12, and tick periods or a null item get 0, so nothing is filled.
        /// </summary>
        private static int ThresholdValue(CashItem item)
        {
            if (item == null)
            {
                return 0;
            }

            Period period = item.historicalData.Aggregation.GetPeriod;

            if (period > Period.TICK1)
            {
                if (period < Period.DAY1)
                {
                    return (int)(24 * Period.HOUR1.Ticks / period.Ticks);
                }
                else if (period < Period.MONTH1)
                {
                    return (int)(Period.MONTH1.Ticks / period.Ticks);
                }
                else
                {
                    return 12;//more than month
                }
            }
            return 0;
        }

        #region Improved Symbol Rendering

        /// <summary>
        /// Builds render data for screen positions start through end: times, values, hole flags,
        /// price range, date and session separators, cluster data and indicator bar appearance. The
        /// result replaces ChartScreenData only when the loop completes; disposal midway or an
        /// exception leaves the previous data.
        /// </summary>
        public void CacheScreenData(int start, int end, Symbol ins)
        {
            try
            {
                var period = cashItem.historicalData.Aggregation.GetPeriod;
                var aggregation = cashItem.historicalData.Aggregation;
                var scaleType = aggregation.TimeScaleType;
                ChartCashItemSeriesCacheScreenDataStorage newStorage = new ChartCashItemSeriesCacheScreenDataStorage();
                bool WeekSeparatorFound = false;
                bool YearSeparatorFound = false;
                bool MonthSeparatorFound = false;
                long lt = 0;
                long rt = 0;
                // Separator state is seeded from the bar before start, so the first visible bar
                // can get a separator relative to its off-screen neighbour.
                GetTime(start > 0 ? start - 1 : start, ref lt, ref rt);
                DateTime statDay = Core.Instance.TimeUtils.ConvertFromUTCToTimeZone(new DateTime(lt, DateTimeKind.Utc), chart.Model.CurrentTimeZone);
                int StatDay = statDay.Day;
                int StatHour = statDay.Hour;
                int StatMinute = statDay.Minute;
                // Weeks are numbered with Monday as first day and the week containing January 1 as
                // week 1.
                int StatWeek = CultureInfo.CurrentCulture.Calendar.GetWeekOfYear(statDay, CalendarWeekRule.FirstDay, DayOfWeek.Monday);
                int StatMonth = statDay.Month;
                int StatYear = statDay.Year;

                ISession lastActiveSession = null;
                TimeSpan prevOpenTime = default;

                // Finer separators are allowed only on shorter periods; minute separators, for
                // example, only at 15 seconds or below.
                newStorage.AllowDisplayMinSeparators = period <= Period.SECOND15;
                newStorage.AllowDisplayHourSeparators = period <= Period.MIN15;
                newStorage.AllowDisplayDaySeparators = period <= Period.HOUR4;
                newStorage.AllowDisplayWeekSeparators = period <= Period.DAY1;
                newStorage.AllowDisplayMonthSeparators = period < Period.MONTH1;
                newStorage.AllowDisplayYearSeparators = period < Period.YEAR1;

                // Sets the converter basis before any GetValue call in the loop below.
                Symbol_Recalc(start, ins);

                int startIndex = Math.Max(0, start);
                // Width given to generated empty bars whose right time has to be derived below.
                long timeFrameRightTimePreviousIndex = GetBarDefaultTime();
                long secondsDelta = long.MinValue;

                // Cluster aggregation depends on the vertical scale, so it is skipped while the
                // scale is 0.
                if (chart.MainWindow.YScale != 0)
                {
                    CacheScreenData_CalculateClustersPointsOfInterest(chart.MainWindow.YScale);
                }

                for (int i = startIndex; i <= end; i++)
                {
                    // Disposal stops the pass without publishing partial data.
                    if (_disposed)
                    {
                        return;
                    }
                    ChartCashItemSeriesCacheScreenData item = new ChartCashItemSeriesCacheScreenData();
                    GetTime(i, ref lt, ref rt);
                    item.Time = lt;
                    item.TimeRight = rt;

                    if (i < 0)
                    {
                        item.Hole = true;
                    }
                    // Negative positions (left of data) and generated empty bars both become
                    // holes.
                    int j = GetIndex(i);
                    if (j < 0)
                    {
                        item.Hole = true;

                        // A generated empty bar gets a right time one default bar width after its
                        // open.
                        if (lt > 0)
                        {
                            item.TimeRight = lt + timeFrameRightTimePreviousIndex;
                        }
                    }

                    item.BaseIntervalIndex = j;

                    if (j >= 0 && j < cashItem.historicalData.Count)
                    {
                        var volumeAnalysisData = cashItem.historicalData[j, SeekOriginHistory.Begin].VolumeAnalysisData;

                        // When clusters are shown at a coarser level, an aggregated snapshot is
                        // taken from the background cache; an uncached last bar is aggregated here
                        // with the tick size scaled by the level, and other uncached bars get no
                        // cluster data until the background task fills the cache.
                        if (volumeAnalysisData != null && VolumeAnalysisForcedAggregationLevel > 1 && chart.VolumeAnalysisRenderersSet.ClusterVisible)
                        {
                            // Создаем кластер из нескольких.

                            ClusterProcessor aggregatedData;
                            bool cached;

                            lock (volumeAnalysisDataRecalculatedCache)
                            {
                                cached = volumeAnalysisDataRecalculatedCache.TryGetValue(lt, out aggregatedData);
                            }

                            // Cached processors were built with the aggregation tick size, so only
                            // the level multiplier is passed here.
                            if (cached)
                            {
                                volumeAnalysisData = aggregatedData.CreateAggregatedSnapshot(VolumeAnalysisForcedAggregationLevel);
                            }
                            else
                            {
                                if (j == cashItem.historicalData.Count - 1)
                                {
                                    volumeAnalysisData = volumeAnalysisData.CreateAggregatedSnapshot(TickSizeForVolumeAnalysisAggregation * VolumeAnalysisForcedAggregationLevel);
                                }
                                else
                                {
                                    volumeAnalysisData = null;
                                }
                            }
                        }

                        item.volumeAnalysisData = volumeAnalysisData;

                        if (item.volumeAnalysisData != null && chart.VolumeAnalysisRenderersSet.ClusterVisible)
                        {
                            // Points of interest are computed only when clusters are visible and
                            // data exists.
                            item.volumeAnalysisDataPointsOfInterest = new global::ImbalanceData.ClusterBarData(item.volumeAnalysisData)
                            {
                                Symbol = chart.Model.Symbol
                            };
                        }
                    }

                    if (i < 0 || j == -1)
                    {
                        item.Hole = true;
                    }

                    // GetTime returns 0 for negative positions, so their time is extrapolated left
                    // of the first bar; position -3 is LeftRelativeBorder minus 3 times
                    // trueTickValue.
                    if (i < 0)
                    {
                        item.Time = LeftRelativeBorder + i * trueTickValue;
                    }

                    // For the classic Ichimoku aggregation, columns 7 and 9 are read as Open and
                    // Close and High and Low are left unset.
                    if (aggregation.Name == IchimokuCloud.IDs.IchimokuTypes.Classic.ToString())
                    {
                        item.Open = GetValue(i, 7);
                        item.Close = GetValue(i, 9);
                        item.Volume = GetVolume(i);
                        item.QuoteAssetVolume = GetValue(i, 21);
                    }
                    else
                    {
                        item.Open = GetValue(i, (int)PriceType.Open);
                        item.High = GetValue(i, (int)PriceType.High);
                        item.Low = GetValue(i, (int)PriceType.Low);
                        item.Close = GetValue(i, (int)PriceType.Close);
                        item.Volume = GetVolume(i);
                        item.QuoteAssetVolume = GetValue(i, 21);
                    }

                    // Items without a time (0 or less) skip time zone conversion and get the
                    // placeholder date below.
                    bool timeIsCalculate = item.Time > 0;

                    if (timeIsCalculate)
                    {
                        if (FastTimeConverting)
                        {
                            // After the first conversion the same tick offset is added to every
                            // later bar, replacing one conversion per bar with an addition.
                            if (secondsDelta != long.MinValue)
                            {
                                item.DateTimeUTC = new DateTime(item.Time + secondsDelta, DateTimeKind.Unspecified);
                                item.DateTime = item.DateTimeUTC;
                            }
                            else
                            {
                                item.DateTimeUTC = new DateTime(item.Time, DateTimeKind.Utc);
                                item.DateTime = Core.Instance.TimeUtils.ConvertFromUTCToTimeZone(item.DateTimeUTC, chart.Model.CurrentTimeZone);
                                secondsDelta = item.DateTime.Ticks - item.Time;
                            }
                        }
                        else
                        {
                            item.DateTimeUTC = new DateTime(item.Time, DateTimeKind.Utc);
                            item.DateTime = Core.Instance.TimeUtils.ConvertFromUTCToTimeZone(item.DateTimeUTC, chart.Model.CurrentTimeZone);
                        }

                        if (item.volumeAnalysisDataPointsOfInterest != null)
                        {
                            item.volumeAnalysisDataPointsOfInterest.UtcTimeTicks = item.Time;
                        }

                        item.Day = item.DateTime.Day;

                        // Daily and longer bars take their month from GetCorrectDateForDailyBar
                        // using the bar's close time instead of the converted open time.
                        if (period >= Period.DAY1)
                        {
                            item.Month = chart.GetCorrectDateForDailyBar(item.DateTimeUTC, item.TimeRight).Month;
                        }
                        else
                        {
                            item.Month = item.DateTime.Month;
                        }

                        item.Year = item.DateTime.Year;
                        item.Hour = item.DateTime.Hour;
                        item.Minute = item.DateTime.Minute;
                    }
                    else
                    {
                        // Placeholder date values for items without a time.
                        item.Day = 1;
                        item.Month = 1;
                        item.Year = 1;
                        item.Hour = 0;
                        item.Minute = 0;
                    }

                    var low = item.Low;
                    var high = item.High;

                    // One-tick bars take their range from open and close only.
                    if (period == Period.TICK1)
                    {
                        low = Math.Min(item.Open, item.Close);
                        high = Math.Max(item.Open, item.Close);
                    }

                    // A zero low counts towards MinLow only when the item has a real time.
                    if (!item.Hole && low < newStorage.MinLow)
                    {
                        if (low != 0)
                        {
                            newStorage.MinLow = low;
                        }
                        else if (cashItem != null && timeIsCalculate)
                        {
                            newStorage.MinLow = low;
                        }
                    }

                    if (!item.Hole && high > newStorage.MaxHigh)
                    {
                        newStorage.MaxHigh = high;
                    }

                    if (CalcTimeSeparators)
                    {
                        // On a tick time scale holes get no separators; on a time scale they do.
                        if (!item.Hole || scaleType == TimeScaleType.Time)
                        {
                            // Each later check overwrites DateSeparatorType, so the coarsest
                            // boundary wins: minute, then hour, day, week, month, year.
                            bool newDay = StatDay != item.Day;
                            bool newHour = newDay || StatHour != item.Hour;
                            if (newStorage.AllowDisplayMinSeparators)
                            {
                                if (i > 0 && (newHour || StatMinute != item.Minute))
                                {
                                    item.DateSeparatorType = DateSeparatorType.Minute;
                                }
                            }
                            if (newStorage.AllowDisplayHourSeparators)
                            {
                                if (i > 0 && newHour)
                                {
                                    item.DateSeparatorType = DateSeparatorType.Hour;
                                }
                            }
                            if (newStorage.AllowDisplayDaySeparators)
                            {
                                if (i > 0 && newDay)
                                {
                                    item.DateSeparatorType = DateSeparatorType.Day;
                                }
                            }

                            if (newStorage.AllowDisplayWeekSeparators && i > 0)
                            {
                                DateTime dateTime = item.DateTime;
                                if (period >= Period.DAY1)
                                {
                                    dateTime = chart.GetCorrectDateForDailyBar(item.DateTimeUTC, item.TimeRight);
                                }
                                item.Week = CultureInfo.CurrentCulture.Calendar.GetWeekOfYear(dateTime, CalendarWeekRule.FirstDay, DayOfWeek.Monday);

                                // A change of week number sets the flag, except a change into week
                                // 1; the separator then waits for the next bar that also starts a
                                // new day.
                                if (StatWeek != item.Week && item.Week != 1)
                                {
                                    WeekSeparatorFound = true;
                                }

                                if (WeekSeparatorFound & newDay)
                                {
                                    WeekSeparatorFound = false;
                                    item.DateSeparatorType = DateSeparatorType.Week;
                                    item.IsWeekSeparator = true;
                                }
                            }

                            // Same deferred rule for months: the flag persists until a bar that
                            // starts a new day.
                            if (newStorage.AllowDisplayMonthSeparators && i > 0)
                            {
                                if (StatMonth != item.Month)
                                {
                                    MonthSeparatorFound = true;
                                }

                                if (MonthSeparatorFound & newDay)
                                {
                                    MonthSeparatorFound = false;
                                    item.DateSeparatorType = DateSeparatorType.Month;
                                }
                            }

                            // A year change marks a separator on the same bar.
                            if (newStorage.AllowDisplayYearSeparators && i > 0)
                            {
                                if (StatYear != item.Year)
                                {
                                    YearSeparatorFound = true;
                                }

                                if (YearSeparatorFound)
                                {
                                    YearSeparatorFound = false;
                                    item.DateSeparatorType = DateSeparatorType.Year;
                                }
                            }

                            var container = chart.Model.SessionsContainer;
                            if (container != null && container.ActiveSessions.Any())
                            {
                                // Session lookup uses the bar's UTC open time reduced to a session
                                // time of day.
                                var sessionTimeOfDay = container.GetSessionTimeOfDay(new DateTime(lt, DateTimeKind.Utc));
                                if (lastActiveSession != null)
                                {
                                    // When the last session's close falls between the previous and
                                    // current time of day, it is forgotten, so reaching that same
                                    // session again still counts as a change.
                                    if (prevOpenTime != default && lastActiveSession.CloseTime > prevOpenTime && lastActiveSession.CloseTime < sessionTimeOfDay)
                                    {
                                        lastActiveSession = null;
                                    }
                                }

                                prevOpenTime = sessionTimeOfDay;

                                var sessions = container.ActiveSessions.Where(s => s.ContainsTime(sessionTimeOfDay)).ToList();
                                ISession session = null;
                                if (sessions.Count == 1)
                                {
                                    session = sessions[0];
                                }
                                else if (sessions.Count > 1)
                                {
                                    // With overlapping sessions the one with the latest open time
                                    // is chosen.
                                    session = sessions.OrderBy(s => s.OpenTime).Last();
                                }

                                // No session separator on the first visible bar or at position 0.
                                if (!ReferenceEquals(session, lastActiveSession) && i > 0 && i != startIndex && session != null)
                                {
                                    item.IsSessionSeparator = true;
                                    item.SessionName = session.Name;
                                }

                                lastActiveSession = session;
                            }
                        }
                    }

                    // Updated for every item, holes included; Week stays 0 when week separators
                    // are not allowed.
                    StatDay = item.Day;
                    StatWeek = item.Week;
                    StatMonth = item.Month;
                    StatYear = item.Year;
                    StatHour = item.Hour;
                    StatMinute = item.Minute;

                    if (j > -1)
                    {
                        item.HistoryItem = CashItem.historicalData[j, SeekOriginHistory.Begin];
                        // Indicators count bars from the newest, so the index is reversed; the
                        // first indicator returning an appearance wins.
                        var bar = chart.IndicatorRenderers.Select(renderer => renderer.Indicator).Select(indicator => indicator.GetBarAppearance(HistoricalDataCount - j - 1)).FirstOrDefault(barAppearance => barAppearance != null);
                        if (bar != null)
                        {
                            item.BarAppearance = bar;
                        }
                    }

                    newStorage.Add(item);
                }

                // When no visible bar set a price range, the previous range is kept so the scale
                // does not collapse.
                if (newStorage.MinLow == double.MaxValue || newStorage.MaxHigh == double.MinValue)
                {
                    if (ChartScreenData != null)
                    {
                        newStorage.MinLow = ChartScreenData.MinLow;
                        newStorage.MaxHigh = ChartScreenData.MaxHigh;
                    }
                }

                ChartScreenData = newStorage;
            }
            catch (Exception fail)
            {
                // Errors are logged and swallowed; ChartScreenData keeps its previous value.
                Core.Instance.Loggers.Log(fail);
            }
        }

        /// <summary>
        /// Symbols with currency volume read QuoteAssetVolume, others read Volume.
        /// </summary>
        public double GetVolume(int index)
        {
            var type = cashItem.historicalData.Symbol.VolumeType == SymbolVolumeType.Currency ? PriceType.QuoteAssetVolume : PriceType.Volume;
            return GetValue(index, (int)type);
        }

        #endregion

        public override void Dispose()
        {
            // Set first so a CacheScreenData loop still running stops at its next iteration.
            _disposed = true;
            // Goes through the property setter, which detaches the history and quote handlers.
            CashItem = null;
            settings = null;
            base.Dispose();
        }

        /// <summary>
        /// Detaches the handlers but keeps the item and the current mapping.
        /// </summary>
        public void DisableCashItemEvents()
        {
            if (cashItem != null)
            {
                cashItem.HistoryExpanded -= OnHistoryExpanded;
                cashItem.QuoteProcessed -= OnQuoteProcessed;
            }
        }

        /// <summary>
        /// Absolute value, since period ticks can be negative as the -1 check in the CashItem
        /// setter shows.
        /// </summary>
        public static double GetTime(Period period, int count)
        {
            return Math.Abs(period.Ticks) * count;
        }

        private double GetTime(int count)
        {
            return GetTime(cashItem.historicalData.Aggregation.GetPeriod, count);
        }

        /// <summary>
        /// Real bars and untimed positions return the stored right time; a generated empty bar
        /// returns its open plus the default bar width.
        /// </summary>
        public long GetBarRightTime(int index)
        {
            long lt = 0;
            long rt = 0;
            GetTime(index, ref lt, ref rt);

            if (lt <= 0 || GetIndex(index) >= 0)
            {
                return rt;
            }

            return lt + GetBarDefaultTime();
        }

        /// <summary>
        /// Width of the newest real bar with a positive span, searching from the last screen
        /// position backwards; falls back to trueTickValue.
        /// </summary>
        private long GetBarDefaultTime()
        {
            if (cashItem != null)
            {
                for (int i = FIndexList.Count - 1; i >= 0; i--)
                {
                    int realIndex = GetIndex(i);

                    if (realIndex >= 0)
                    {
                        var item = cashItem[realIndex];

                        if (item != null)
                        {
                            var timeFrameItem = item.TicksRight - item.TicksLeft;

                            if (timeFrameItem > 0)
                            {
                                return timeFrameItem;
                            }
                        }
                    }
                }
            }

            return trueTickValue;
        }

        /// <summary>
        /// Returns the open and close ticks of a screen position. Negative positions, a null item
        /// or an empty list give 0 and 0; positions in range read the history item or ZeroTimes;
        /// positions past the end are extrapolated from the last bar.
        /// </summary>
        public void GetTime(int index, ref long lt, ref long rt)
        {
            var countIndex = FIndexList.Count;

            if (index < 0 || cashItem == null || countIndex == 0)
            {
                lt = 0;
                rt = 0;

                return;
            }

            if (index >= 0 && index < countIndex)
            {
                index = GetIndex(index);

                if (index < 0)
                {
                    // Empty bar -k reads ZeroTimes[k] and spans one period.
                    lt = ZeroTimes[index * -1];
                    rt = lt + (long)GetTime(1);

                    return;
                }

                var item = cashItem[index];

                if (item != null)
                {
                    lt = item.TicksLeft;
                    rt = item.TicksRight;
                }
                else
                {
                    lt = 0;
                    rt = 0;
                }

                return;
            }

            // Example: 100 positions with the last bar opening at T, index 102 gives T + 3 *
            // trueTickValue. If the last position is an empty bar, lt and rt keep the caller's
            // values.
            int rightIndex = GetIndex(countIndex - 1);

            if (rightIndex >= 0)
            {
                var item = cashItem[rightIndex];

                if (item != null)
                {
                    lt = item.TicksLeft + trueTickValue * (index - countIndex + 1);
                    rt = lt + trueTickValue;
                }
                else
                {
                    lt = 0;
                    rt = 0;
                }
            }
        }

        /// <summary>
        /// Binary search for the screen position whose span contains time, narrowing i1 to i0 by
        /// open times until they are equal or adjacent, then checking both spans. Returns -1 for an
        /// empty series or a time after the span found at the end; times between two opens go to
        /// the left one.
        /// </summary>
        public int FindIntervalBinary(long time)
        {
            var count = Count;
            int i0 = count - 1;
            int i1 = 0;
            int i2 = 0;
            long lt = 0;
            long rt = 0;

            while ((i0 - i1) > 1)
            {
                i2 = i1 + (i0 - i1) / 2;
                GetTime(i2, ref lt, ref rt);

                if (time >= lt)
                {
                    i1 = i2;
                }
                else
                {
                    i0 = i2;
                }
            }

            if ((i0 - i1) == 0)
            {
                GetTime(i1, ref lt, ref rt);

                // A span whose open is one tick after its close is treated as a single instant.
                if (lt - rt == 1)
                {
                    rt = lt;
                }

                if (time >= lt && time <= rt)
                {
                    return i1;
                }
                else if (i1 > 0)
                {
                    return (i1 - 1);
                }
                else
                {
                    return -1;
                }
            }
            else if ((i0 - i1) == 1) //end, middle, begin
            {
                // Checks the left span, the right span, then the space between the two opens.
                GetTime(i1, ref lt, ref rt);
                long lt2 = 0;
                long rt2 = 0;
                GetTime(i0, ref lt2, ref rt2);

                if (lt - rt == 1)
                {
                    rt = lt;
                }

                if (lt2 - rt2 == 1)
                {
                    rt2 = lt2;
                }

                if (time >= lt && time <= rt)
                {
                    return i1;
                }
                else if (time >= lt2 && time <= rt2)
                {
                    return i0;
                }
                else if (time > lt && time < lt2)
                {
                    return i1;
                }
                else
                {
                    // For periods ordered below TICK1, a search ending on the last history index
                    // returns that index.
                    if (cashItem != null && cashItem.historicalData.Aggregation.GetPeriod < Period.TICK1 && i0 == cashItem.historicalData.Count - 1)
                    {
                        return i0;
                    }
                    else if (time > rt)
                    {
                        return -1;
                    }
                    else if (i1 > 0)
                    {
                        return (i1 - 1);
                    }

                    // Last resort: the offset from the first position divided by the periodTicks
                    // field.
                    long begin = 0;
                    long beginRight = 0;
                    GetTime(0, ref begin, ref beginRight);
                    return (int)((time - begin) / periodTicks);
                }
            }

            return -1;
        }

        /// <summary>
        /// Converts a time to a fractional screen position through the block list, returning 0 when
        /// there are no blocks. Inside a normal block the result is LeftIndex plus elapsed time
        /// over RelativePeriodBar: a block at index 40 starting 09:30 with 1-minute bars maps
        /// 09:32:30 to 42.5.
        /// </summary>
        public double FindBlockBinary(long time, PointConverterSettings settings = null)
        {
            if (dataBlocks.Count == 0)
            {
                return 0;
            }

            int i0 = 0;
            int i1 = dataBlocks.Count - 1;

            // Finds the last block whose start time is not after time.
            while ((i1 - i0) > 1)
            {
                int i2 = i0 + (i1 - i0) / 2;
                var lt = dataBlocks[i2].LeftTime;

                if (time >= lt)
                {
                    i0 = i2;
                }
                else
                {
                    i1 = i2;
                }
            }

            ChartCashItemSeriesDataBlock block = null;

            if ((i1 - i0) == 0)
            {
                block = dataBlocks[i1];
            }
            else if ((i1 - i0) == 1)
            {
                var blockRight = dataBlocks[i1];
                block = blockRight.LeftTime <= time ? blockRight : dataBlocks[i0];
            }

            // A time inside a hole snaps to the hole's index, or to the larger of the two
            // neighbouring indexes when the right border is requested.
            if (block.IsHole)
            {
                if (settings != null && settings.showRightBorder)
                {
                    return Math.Max(dataBlocks[i1].LeftIndex, dataBlocks[i0].LeftIndex);
                }
                else
                {
                    return block.LeftIndex;
                }
            }

            return block.LeftIndex + (time - block.LeftTime) / (double)RelativePeriodBar;
        }

        /// <summary>
        /// Converts a time to a fractional screen position. Times before the first bar or after the
        /// last one are extrapolated with trueTickValue; inside the data, tick charts interpolate
        /// between consecutive opens, non-linear timelines interpolate within the bar's own span,
        /// and other charts use the block search.
        /// </summary>
        public double FindIntervalExactly(long time, PointConverterSettings settings = null)
        {
            // Example: one trueTickValue before LeftRelativeBorder gives -1.
            if (time < LeftRelativeBorder)
            {
                return (time - LeftRelativeBorder) / (double)trueTickValue;
            }
            else if (time >= RightRelativeBorder)
            {
                // One-tick charts count from Count - 1 because the last tick has no width; a time
                // exactly at the right border on a period ordered below TICK1 falls through to the
                // search instead.
                if (cashItem.historicalData.Aggregation.GetPeriod >= Period.TICK1 || time > RightRelativeBorder)
                {
                    return ((cashItem != null && cashItem.historicalData.Aggregation.GetPeriod == Period.TICK1 ? Count - 1 : Count) + (time - RightRelativeBorder) / (double)trueTickValue);
                }
            }

            if (cashItem.historicalData.Aggregation.GetPeriod == Period.TICK1)
            {
                int i = FindIntervalBinary(time);
                long lt = 0;
                long rt = 0;
                GetTime(i, ref lt, ref rt);
                long leftBorder = lt;
                GetTime(i + 1, ref lt, ref rt);
                long rightBorder = lt;

                if (rightBorder == leftBorder)
                {
                    return i;
                }

                long timeOffset = time - leftBorder;
                return i + timeOffset / (double)(rightBorder - leftBorder);
            }
            else if (NonLinearTimeline)
            {
                // The position is the bar found plus the share of its span already elapsed.
                int i = FindIntervalBinary(time);
                long lt = 0;
                long rt = 0;
                GetTime(i, ref lt, ref rt);
                long leftBorder = lt;
                long rightBorder = rt;
                long timeOffset = time - leftBorder;

                if (rightBorder == leftBorder)
                {
                    return i;
                }

                // Example: a bar spanning 59 ticks and a time 60 ticks after its open returns the
                // start of the next position.
                if (timeOffset - 1 == rightBorder - leftBorder)
                {
                    return i + 1;
                }

                double offset = timeOffset / (double)(rightBorder - leftBorder);

                // Past the bar's close but before the next open, the offset is stretched over the
                // distance to the next open; at or beyond the next open it is capped at 1.
                if (offset > 1)
                {
                    GetTime(i + 1, ref lt, ref rt);

                    if (time < lt)
                    {
                        offset = timeOffset / (double)(lt - leftBorder);
                    }
                    else
                    {
                        offset = 1.0;
                    }
                }

                return (i + offset);
            }

            return FindBlockBinary(time, settings);
        }

        /// <summary>
        /// Inverse of FindIntervalExactly: converts a fractional screen position back to ticks,
        /// extrapolating with trueTickValue outside the data. Inside, the result is the bar's open
        /// plus the fraction times a width: trueTickValue normally, the distance to the next open
        /// on one-tick charts, and the bar's own span on non-linear timelines.
        /// </summary>
        public long FindTimeExactly(double barIndex)
        {
            var period = trueTickValue;
            // Matches the Count - 1 rule FindIntervalExactly uses for one-tick charts, so both
            // conversions agree at the right edge.
            var durationNumber = cashItem != null && cashItem.historicalData.Aggregation.GetPeriod == Period.TICK1 ? Count - 1 : Count;

            if (barIndex < 0)
            {
                return (long)(LeftRelativeBorder + barIndex * period);
            }
            else if (barIndex >= durationNumber)
            {
                return (long)((barIndex - durationNumber) * period + RightRelativeBorder);
            }
            else
            {
                int iBarIndex = (int)barIndex;
                long lt = 0;
                long rt = 0;
                GetTime(iBarIndex, ref lt, ref rt);
                long leftBorder = lt;

                if (cashItem.historicalData.Aggregation.GetPeriod == Period.TICK1)
                {
                    GetTime(iBarIndex + 1, ref lt, ref rt);
                    period = lt - leftBorder;
                }
                else if (NonLinearTimeline)
                {
                    GetTime(iBarIndex, ref lt, ref rt);
                    period = rt - leftBorder;
                }

                return leftBorder + (long)((barIndex - iBarIndex) * period);
            }
        }

        #region OnEvents

        /// <summary>
        /// Invokes subscribers through InvokeSafely.
        /// </summary>
        private void OnIndexesRecalculated()
        {
            IndexesRecalculated.InvokeSafely();
        }

        #endregion

        #region Handlers

        /// <summary>
        /// A single added item on a large history is appended by RecalcIndicesSmart; anything else,
        /// or smart mode turned off, rebuilds all lists.
        /// </summary>
        private void OnHistoryExpanded(CashItem item, int fromIndex, int toIndex)
        {
            if (UseRecalcIndicesSmart && toIndex == fromIndex + 1 && item.historicalData.Count > SmartRecalcMinCount)
            {
                RecalcIndicesSmart();
            }
            else
            {
                RecalculateIndices();
            }
        }

        /// <summary>
        /// On non-linear timelines the last bar can grow with each quote, so the right border
        /// follows its close time.
        /// </summary>
        private void OnQuoteProcessed(CashItem item)
        {
            if (NonLinearTimeline && item.historicalData.Count > 0)
            {
                RightRelativeBorder = item[item.historicalData.Count - 1].TicksRight;
            }
        }

        #endregion

        #region Symbol RENDERING TOOLS

        /// <summary>
        /// Chooses the basis value shared by the relative and log converters: the open of the first
        /// real bar after the screen start, the open of the first bar in the list, or the symbol's
        /// daily open. Without a usable bar or symbol the basis is 0.
        /// </summary>
        private void Symbol_Recalc(int start, Symbol symbol)
        {
            var n = 0.0;
            // From RecalculateIndices the first entry is a real bar, because empty bars are
            // inserted only after a previous bar.
            var i = FIndexList.Count > 0 ? FIndexList[0] : -1;

            var tmp = settings.BasisType;

            switch (tmp)
            {
                case ChartCashItemSeriesDataTypeBasisType.BeginOfScreen:
                {
                    if (start >= 0)
                    {
                        // Looks one position past start and moves right to the next real bar if
                        // that one is empty.
                        start = GetIndex(start + 1, ChartCashItemSeriesGetIndexType.ExactlyOrNearestNonEmpty);

                        if (start >= 0)
                        {
                            n = cashItem[start, PriceType.Open];
                        }
                    }
                    else if (i != -1)
                    {
                        n = cashItem[i, PriceType.Open];
                    }
                }
                break;
                case ChartCashItemSeriesDataTypeBasisType.BeginOfData:
                {
                    if (i != -1)
                    {
                        n = cashItem[i, PriceType.Open];
                    }
                }
                break;
                case ChartCashItemSeriesDataTypeBasisType.BeginOfDay:
                {
                    if (symbol != null)
                    {
                        n = symbol.Open;
                    }
                }
                break;
            }

            // Both converters get the same basis, so switching DataType needs no new pass.
            settings.logDataConverter.BasisValue = settings.relativeDataConverter.BasisValue = n;
        }

        #endregion

        #region Volume Analysis

        /// <summary>
        /// Aggregation multiplier for clusters, recomputed at each cache pass while the vertical
        /// scale is non-zero.
        /// </summary>
        public int VolumeAnalysisForcedAggregationLevel { get => forcedMultiplier; set => forcedMultiplier = value; }

        /// <summary>
        /// Multiplies the aggregation level by 10 until a cluster cell reaches the minimum height
        /// or the level reaches 1000, so the result is 1, 10, 100 or 1000. Example: scale times
        /// step of 0.3 gives 3 at 10, still under 4, then 30 at 100, which is returned. Disabled
        /// settings give 1.
        /// </summary>
        private int CalcForcedAggregationLevel(double yScale)
        {
            if (settings != null && !settings.AllowVolumeAnalysisForcedAggregationLevel)
            {
                return 1;
            }

            var targetValue = TickSizeForVolumeAnalysisAggregation;
            int multiplier = 1;
            double currentStep = yScale * targetValue * multiplier;

            while (currentStep < MinVolumeAnalysisCellHeight && multiplier < 1000)
            {
                multiplier *= 10;

                currentStep = yScale * targetValue * multiplier;
            }

            return multiplier;
        }

        /// <summary>
        /// Symbol tick size times the custom step, raised to the symbol's minimum cluster tick size
        /// when one is defined.
        /// </summary>
        internal double TickSizeForVolumeAnalysisAggregation
        {
            get
            {
                double targetValue = chart.Model.CurrentSymbolTickSize;
                targetValue *= chart.VolumeAnalysisRenderersSet.GeneralSettings.CustomStep;

                if (!double.IsNaN(chart.Model.Symbol.MinVolumeAnalysisTickSize))
                {
                    targetValue = Math.Max(targetValue, chart.Model.Symbol.MinVolumeAnalysisTickSize);
                }

                return targetValue;
            }
        }

        /// <summary>
        /// Background pass that builds a ClusterProcessor for each bar with volume analysis data,
        /// newest first, skipping keys already cached. The last bar is left out; CacheScreenData
        /// aggregates it on each pass. Stops on cancellation, and returns at once if the item is
        /// null or the series is disposed.
        /// </summary>
        private void CacheScreenData_VolumeAnalysisDataRecalculation(CancellationToken token)
        {
            if (cashItem == null || _disposed)
            {
                return;
            }

            double tickSize = TickSizeForVolumeAnalysisAggregation;

            for (int i = cashItem.historicalData.Count - 2; i >= 0; i--)
            {
                if (token.IsCancellationRequested)
                {
                    return;
                }

                var hItem = cashItem.historicalData[i, SeekOriginHistory.Begin];

                if (hItem.VolumeAnalysisData != null)
                {
                    // The lock is held per bar, so the render pass can read the cache between
                    // insertions.
                    lock (volumeAnalysisDataRecalculatedCache)
                    {
                        if (!volumeAnalysisDataRecalculatedCache.ContainsKey(hItem.TicksLeft))
                        {
                            volumeAnalysisDataRecalculatedCache[hItem.TicksLeft] = new ClusterProcessor(hItem.VolumeAnalysisData, tickSize);
                        }
                    }
                }
            }
        }

        private void CacheScreenData_CalculateClustersPointsOfInterest(double yScale)
        {
            VolumeAnalysisForcedAggregationLevel = CalcForcedAggregationLevel(yScale);

            var tickSize = chart.Model.CurrentSymbolTickSize;
            var cStep = chart.VolumeAnalysisRenderersSet.GeneralSettings.CustomStep;
            var count = cashItem.historicalData.Count;

            // Если поменялся тик сайз символа, кастом шаг, количество баров - пересчитать.

            if (volumeAnalysisTickSize2 != tickSize || volumeAnalysisCStep2 != cStep || volumeAnalysisCount2 != count || NeedRecalculateVolumeAnalysis)
            {
                // Cached processors depend on tick size and step but not on bar count, so only a
                // change of either clears them; a new bar keeps existing entries and adds the
                // missing ones.
                if (volumeAnalysisTickSize2 != tickSize || volumeAnalysisCStep2 != cStep)
                {
                    lock (volumeAnalysisDataRecalculatedCache)
                    {
                        volumeAnalysisDataRecalculatedCache.Clear();
                    }
                }

                NeedRecalculateVolumeAnalysis = false;
                // The previous background pass is cancelled before a new token source replaces it.
                cts?.Cancel();
                cts = new CancellationTokenSource();

                // The background pass starts only while clusters are visible; the change has
                // already been consumed above.
                if (chart.VolumeAnalysisRenderersSet.ClusterVisible)
                {
                    Task.Run(CacheScreenData_DoVolumeAnalysisRecalculation);
                }
            }

            // Stored unconditionally, so an unchanged state does not restart the pass on the next
            // call.
            volumeAnalysisTickSize2 = tickSize;
            volumeAnalysisCStep2 = cStep;
            volumeAnalysisCount2 = count;
        }

        /// <summary>
        /// Reads the cts field when the task runs and passes its token to the recalculation.
        /// </summary>
        private void CacheScreenData_DoVolumeAnalysisRecalculation()
        {
            CacheScreenData_VolumeAnalysisDataRecalculation(cts.Token);
        }

        #endregion

        #endregion
    }
}
