/*
 * Turns each bar's buy and sell volumes per price into imbalance flags and zones. Update handles
 * one bar under a lock: it classifies diagonal pairs of adjacent levels, feeds the levels in
 * ascending price to two generators (a stacked one needing ImbalanceZonesCount consecutive levels
 * and a single-level one), caches the result, and advances zones left by earlier bars. A new bar
 * first rotates the previous bar's zones into history. Calculate replays every bar and then calls
 * PublishZones, which exposes the caches through the public properties; per-bar statistics go into
 * BarCaches.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Renderers.Chart.Cluster.Imbalance;

namespace ImbalanceZones
{
    internal class ImbalanceZoneCalculator
    {
        private readonly StackedImbalance.StackedImbalanceSettings settings;
        /// <summary>
        /// Per-bar statistics and level flags keyed by the bar's TicksLeft, so repeated Update
        /// calls for the same bar reuse and overwrite one entry.
        /// </summary>
        public Dictionary<long, BarImbalanceCache> BarCaches;

        private bool onlyCalculateStackedZones;
        private List<ImbalanceZone> stackedHistoryZones;
        private List<ImbalanceZone> stackedRealTimeZones;
        /// <summary>
        /// Working lists that Update fills; the public zone properties only take these values when
        /// PublishZones assigns them.
        /// </summary>
        private List<ImbalanceZone> stackedHistoryZonesCache;
        private List<ImbalanceZone> stackedRealTimeZonesCache;
        private Dictionary<long, List<ImbalanceZone>> historyZones;
        private Dictionary<long, List<ImbalanceZone>> realTimeZones;
        private List<ImbalanceZone> historyZonesCache;
        private List<ImbalanceZone> realTimeZonesCache;
        /// <summary>
        /// False while Calculate replays the whole history, true once it has published the result.
        /// </summary>
        private bool isFullUpdated;

        private int lastUpdatedBarIndex;

        /// <summary>
        /// 활성화 시 단일 레벨 임밸런스 존(HistoryZones, RealTimeZones)은 계산하지 않고
        /// 연속(스택) 임밸런스 존만 계산합니다.
        /// </summary>
        public bool OnlyCalculateStackedZones
        {
            get { return onlyCalculateStackedZones; }
            set { onlyCalculateStackedZones = value; }
        }

        /// <summary>
        /// 이전 바들에서 계산되어 누적된 스택 임밸런스 존 (최대 MaxZonesCount 개).
        /// </summary>
        public List<ImbalanceZone> StackedHistoryZones
        {
            get { return stackedHistoryZones; }
            private set { stackedHistoryZones = value; }
        }

        /// <summary>
        /// 가장 최근 바에서 계산된 스택 임밸런스 존.
        /// </summary>
        public List<ImbalanceZone> StackedRealTimeZones
        {
            get { return stackedRealTimeZones; }
            private set { stackedRealTimeZones = value; }
        }

        public Dictionary<long, List<ImbalanceZone>> HistoryZones
        {
            get { return historyZones; }
            private set { historyZones = value; }
        }


        public Dictionary<long, List<ImbalanceZone>> RealTimeZones
        {
            get { return realTimeZones; }
            private set { realTimeZones = value; }
        }

        public bool IsFullUpdated
        {
            get { return isFullUpdated; }
            private set { isFullUpdated = value; }
        }

        public int LastUpdatedBarIndex
        {
            get { return lastUpdatedBarIndex; }
            private set { lastUpdatedBarIndex = value; }
        }

        /// <summary>
        /// Taken by Update around its per-bar work and by PublishZones around the swap, so the two
        /// do not interleave.
        /// </summary>
        private readonly object syncRoot = new object();
        public ImbalanceZoneCalculator(StackedImbalance.StackedImbalanceSettings settings)
        {
            this.settings = settings;

            StackedHistoryZones = new List<ImbalanceZone>();
            StackedRealTimeZones = new List<ImbalanceZone>();
            stackedHistoryZonesCache = new List<ImbalanceZone>();
            stackedRealTimeZonesCache = new List<ImbalanceZone>();
            HistoryZones = new Dictionary<long, List<ImbalanceZone>>();
            RealTimeZones = new Dictionary<long, List<ImbalanceZone>>();
            historyZonesCache = new List<ImbalanceZone>();
            realTimeZonesCache = new List<ImbalanceZone>();
            BarCaches = new Dictionary<long, BarImbalanceCache>();
        }

        /// <summary>
        /// Recomputes one bar. forceUpdate makes it rotate the previous bar's zones into history as
        /// if a new bar had started; Calculate needs this because it replays bars whose caches may
        /// already exist. Bars without volume analysis data are skipped, and any exception is
        /// logged rather than thrown.
        /// </summary>
        public void Update(IHistoryItem historyItem, IHistoryItem previousHistoryItem, int barIndex, double tickSize, int gapTicks, bool forceUpdate = false)
        {
            if (historyItem?.VolumeAnalysisData == null)
                return;

            try
            {
                // Set before the lock is taken, so it already reflects this bar while another
                // thread still holds the lock or if processing fails.
                LastUpdatedBarIndex = barIndex;
                lock (syncRoot)
                {
                    bool newBarCreated = false;
                    // A missing entry means a bar not seen before, which, like forceUpdate,
                    // triggers the rotation of the previous bar's zones below.
                    if (!BarCaches.TryGetValue(historyItem.TicksLeft, out var barCache))
                    {
                        BarCaches[historyItem.TicksLeft] = barCache = new BarImbalanceCache();

                        newBarCreated = true;
                    }

                    // These stay 0 when the bar has a single price level or a denominator volume
                    // is zero.
                    double ratioHigh = 0d, ratioLow = 0d;
                    if (forceUpdate || newBarCreated)
                    {
                        int index = 0;
                        // The previous bar's stacked zones join history, which is trimmed from the
                        // front so only the newest MaxZonesCount remain. Example: with
                        // MaxZonesCount 5, a history of 4 and three new zones, the count reaches
                        // 7. The check at index 0 sees only 5 and does nothing, and the final trim
                        // removes the two oldest.
                        foreach (var zone in stackedRealTimeZonesCache)
                        {
                            stackedHistoryZonesCache.Add(zone);
                            if (index % settings.MaxZonesCount == 0 && stackedHistoryZonesCache.Count > settings.MaxZonesCount)
                            {
                                stackedHistoryZonesCache.RemoveRange(0, (stackedHistoryZonesCache.Count - settings.MaxZonesCount));
                            }

                            index++;
                        }

                        if (stackedHistoryZonesCache.Count > settings.MaxZonesCount)
                        {
                            stackedHistoryZonesCache.RemoveRange(0, (stackedHistoryZonesCache.Count - settings.MaxZonesCount));
                        }

                        // Single-level zones go to history with no cap; the loop further down
                        // closes them on this same call.
                        foreach (var zone in realTimeZonesCache)
                        {
                            historyZonesCache.Add(zone);
                        }
                    }

                    // Two fresh generators are built per call. The first forms stacked zones
                    // needing ImbalanceZonesCount consecutive imbalanced levels. The second has a
                    // count of 1, so each run of imbalanced levels becomes a zone as soon as it
                    // starts.
                    var realtimeZoneGenerator = new ImbalanceZoneGenerator(settings.ImbalanceZonesCount);
                    var zoneGenerator = new ImbalanceZoneGenerator(1);
                    // Keys are sorted ascending so the loop walks adjacent price levels from the
                    // lowest up.
                    var priceLevels = historyItem.VolumeAnalysisData.PriceLevels.Keys.ToList();
                    priceLevels.Sort();

                    // Each pass compares the pair (i, i+1). With fewer than two levels the loop
                    // never runs: no zones are found, both ratios are stored as 0, and the
                    // zero-print fields keep their earlier values.
                    for (int i = 0; i < priceLevels.Count - 1; i++)
                    {
                        double bottomPriceLevel = priceLevels[i];
                        double topPriceLevel = priceLevels[i + 1];

                        // Subtracting in decimal keeps floating-point noise out of the gap. A gap
                        // wider than gapTicks ticks disqualifies the pair: with tickSize 0.25 and
                        // gapTicks 2, a 0.75 gap is large and a 0.5 gap is not.
                        double priceLevelGap = (double)((decimal)topPriceLevel - (decimal)bottomPriceLevel);
                        bool isLargeGap = gapTicks == 1
                            ? priceLevelGap > tickSize
                            : priceLevelGap > (tickSize * gapTicks);

                        var bottomPrice = historyItem.VolumeAnalysisData.PriceLevels[bottomPriceLevel];
                        var topPrice = historyItem.VolumeAnalysisData.PriceLevels[topPriceLevel];

                        // The comparison is diagonal: sells at the lower level against buys at the
                        // level above.
                        double bottomSellVolume = bottomPrice.SellVolume;
                        double topBuyVolume = topPrice.BuyVolume;

                        // Level entries persist in the bar cache across updates, so flags not
                        // rewritten in this pass keep their earlier values.
                        if (!barCache.PriceLevelCache.TryGetValue(bottomPriceLevel, out var bottomPriceLevelData))
                        {
                            barCache.PriceLevelCache[bottomPriceLevel] = bottomPriceLevelData = new PriceLevelImbalance();
                        }

                        if (!barCache.PriceLevelCache.TryGetValue(topPriceLevel, out var topPriceLevelData))
                        {
                            barCache.PriceLevelCache[topPriceLevel] = topPriceLevelData = new PriceLevelImbalance();
                        }

                        // Only the last pair sees the highest level. Trades on both sides mark an
                        // unfinished auction. A zero buy side, including both sides zero, gives
                        // NoBuy because that branch is tested first.
                        if (i == priceLevels.Count - 2)
                        {
                            if (topPrice.BuyVolume > 0 && topPrice.SellVolume > 0)
                            {
                                barCache.HasTopUnfinishedAuction = true;
                                barCache.TopZero = ZeroPrintType.Unfinished;
                            }
                            else if (topPrice.BuyVolume == 0)
                            {
                                barCache.HasTopUnfinishedAuction = false;
                                barCache.TopZero = ZeroPrintType.NoBuy;
                            }
                            else if (topPrice.SellVolume == 0)
                            {
                                barCache.HasTopUnfinishedAuction = false;
                                barCache.TopZero = ZeroPrintType.NoSell;
                            }
                        }

                        // The same classification for the lowest level, done on the first pair.
                        if (i == 0)
                        {
                            if (bottomPrice.BuyVolume > 0 && bottomPrice.SellVolume > 0)
                            {
                                barCache.HasBottomUnfinishedAuction = true;
                                barCache.BottomZero = ZeroPrintType.Unfinished;
                            }
                            else if (bottomPrice.BuyVolume == 0)
                            {
                                barCache.HasBottomUnfinishedAuction = false;
                                barCache.BottomZero = ZeroPrintType.NoBuy;
                            }
                            else if (bottomPrice.SellVolume == 0)
                            {
                                barCache.HasBottomUnfinishedAuction = false;
                                barCache.BottomZero = ZeroPrintType.NoSell;
                            }
                        }

                        // Mark if there is bottom or top priceLevel
                        bottomPriceLevelData.IsBottomLevel = i == 0;
                        bottomPriceLevelData.IsTopLevel = false;
                        topPriceLevelData.IsTopLevel = i + 1 == priceLevels.Count - 1;
                        topPriceLevelData.IsBottomLevel = false;

                        // Only the lowest level passes here, as its IsTopLevel was just cleared.
                        // RatioLow is sells at the next level up over sells at the lowest level,
                        // e.g. 12 / 4 = 3.0.
                        if (bottomPriceLevelData.IsTopBottomLevel)
                        {
                            double lowPriceSellVolume = bottomPrice.SellVolume;
                            double highPriceSellVolume = topPrice.SellVolume;
                            if (lowPriceSellVolume != 0)
                            {
                                ratioLow = Math.Round(highPriceSellVolume / lowPriceSellVolume, 2);
                            }
                        }

                        // Only the highest level passes, since its IsBottomLevel was just cleared.
                        // RatioHigh is buys at the level just below over buys at the highest
                        // level, e.g. 30 / 10 = 3.0.
                        if (topPriceLevelData.IsTopBottomLevel)
                        {
                            double highPriceBuyVolume = bottomPrice.BuyVolume;
                            double lowPriceBuyVolume = topPrice.BuyVolume;
                            if (lowPriceBuyVolume != 0)
                            {
                                ratioHigh = Math.Round(highPriceBuyVolume / lowPriceBuyVolume, 2);
                            }
                        }

                        { // Imbalance Level with FilteredValue and SkipZeroValues
                            // && binds tighter than ||, so the pair is skipped if the gap is
                            // large, if both sides are under FilteredValue, or if SkipZeroValues
                            // is on and either side is zero.
                            if (isLargeGap ||
                                topBuyVolume < settings.FilteredValue && bottomSellVolume < settings.FilteredValue ||
                                settings.SkipZeroValues && (topBuyVolume == 0 || bottomSellVolume == 0))
                            {
                                bottomPriceLevelData.IsSellImbalance = false;
                                topPriceLevelData.IsBuyImbalance = false;
                            }
                            else
                            {
                                // Check ask dominance at this priceLevel
                                for (int j = 0; j < settings.SortedImbalanceLevels.Count; j++)
                                {
                                    // Levels are tried in sorted order; the first enabled one
                                    // whose ratio is met sets the flag and its index, then stops.
                                    // Example: bottom sells 300, top buys 100, ratio 3: 300 / 100
                                    // = 3 ≥ 3 marks a sell imbalance at the bottom level. A zero
                                    // opposite side counts as met whenever its own side is
                                    // nonzero.
                                    ImbalanceLevel imbalanceLevel = settings.SortedImbalanceLevels[j];
                                    if (imbalanceLevel.Enabled && bottomSellVolume != 0)
                                    {
                                        bool isOrderBlockSell = topBuyVolume == 0 ||
                                                                bottomSellVolume / topBuyVolume >= imbalanceLevel.Ratio;
                                        if (isOrderBlockSell)
                                        {
                                            bottomPriceLevelData.ImbalanceSellColoringLevelIndex = j;
                                            bottomPriceLevelData.IsSellImbalance = true;
                                            topPriceLevelData.IsBuyImbalance = false;
                                            break;
                                        }
                                    }

                                    // Check bid dominance at this priceLevel
                                    if (imbalanceLevel.Enabled && topBuyVolume != 0)
                                    {
                                        bool isOrderBlockBuy = bottomSellVolume == 0 ||
                                            topBuyVolume / bottomSellVolume >= imbalanceLevel.Ratio;
                                        if (isOrderBlockBuy)
                                        {
                                            topPriceLevelData.ImbalanceBuyColoringLevelIndex = j;
                                            bottomPriceLevelData.IsSellImbalance = false;
                                            topPriceLevelData.IsBuyImbalance = true;
                                            break;
                                        }
                                    }

                                    // Reached only when level j matched neither side. If no
                                    // enabled level in a non-empty list matches, both flags end
                                    // false with index -1.
                                    bottomPriceLevelData.IsSellImbalance = false;
                                    bottomPriceLevelData.ImbalanceSellColoringLevelIndex = -1;
                                    topPriceLevelData.IsBuyImbalance = false;
                                    topPriceLevelData.ImbalanceBuyColoringLevelIndex = -1;
                                }
                            }
                        }

                        // Each level reaches the generators once, in ascending price. A level is
                        // sent as the bottom of pair i, after its sell flag was set here and its
                        // buy flag in pair i-1. The highest level is sent after its own pair.
                        realtimeZoneGenerator.Process(bottomPriceLevelData, bottomPriceLevel, historyItem.TicksLeft);
                        if (!OnlyCalculateStackedZones)
                        {
                            zoneGenerator.Process(bottomPriceLevelData, bottomPriceLevel, historyItem.TicksLeft);
                        }

                        if (topPriceLevelData.IsTopLevel)
                        {
                            realtimeZoneGenerator.Process(topPriceLevelData, topPriceLevel, historyItem.TicksLeft);
                            if (!OnlyCalculateStackedZones)
                            {
                                zoneGenerator.Process(topPriceLevelData, topPriceLevel, historyItem.TicksLeft);
                            }
                        }
                    }

                    // Written after the loop, so a bar where no ratio could be computed stores 0
                    // rather than its older values.
                    barCache.RatioHigh = ratioHigh;
                    barCache.RatioLow = ratioLow;

                    // Without a previous bar the earlier DeltaChange is kept (0 for a new cache).
                    if (previousHistoryItem?.VolumeAnalysisData != null)
                    {
                        barCache.DeltaChange = historyItem.VolumeAnalysisData.Total.Delta - previousHistoryItem.VolumeAnalysisData.Total.Delta;
                    }

                    double open = historyItem[PriceType.Open], close = historyItem[PriceType.Close];

                    double fromPrice, toPrice, barHigh = historyItem[PriceType.High], barLow = historyItem[PriceType.Low];
                    // This is the bar range used to test whether the bar touches earlier stacked
                    // zones: high/low for HighLow, otherwise open/close.
                    switch (settings.IntersectionType)
                    {
                        case ZoneIntersectionType.HighLow:
                            fromPrice = barLow;
                            toPrice = barHigh;
                            break;

                        default:
                            fromPrice = open;
                            toPrice = close;
                            break;
                    }

                    bool isFallingRange = fromPrice > toPrice;
                    bool isRisingRange = toPrice > fromPrice;
                    bool isFlatRange = toPrice == fromPrice;

                    // Advances unfinished stacked history zones. A zone touched by this bar gets
                    // RightTime set to this bar's left time; when a later bar starts, that time is
                    // older and the zone is finished. If a repeat update of the same bar no longer
                    // touches it, RightTime goes back to MaxValue. Example: with zone 101–102 and
                    // a bar with low 100 and high 100.75 under HighLow, the bottom 101 is above
                    // 100.75, so there is no touch.
                    foreach (var zone in stackedHistoryZonesCache)
                    {
                        if (zone.IsFinished)
                            continue;

                        if (zone.RightTime != long.MaxValue && zone.RightTime < historyItem.TicksLeft)
                        {
                            zone.IsFinished = true;
                        }
                        else if (isFallingRange && (zone.BottomPrice > fromPrice || zone.TopPrice < toPrice) ||
                            isRisingRange && (zone.BottomPrice > toPrice || zone.TopPrice < fromPrice) ||
                            isFlatRange && (zone.BottomPrice > toPrice || zone.TopPrice < toPrice))
                        {
                            zone.RightTime = long.MaxValue;
                        }
                        else
                        {
                            zone.RightTime = historyItem.TicksLeft;
                        }
                    }

                    // Single-level history zones last one bar: the first Update after they are
                    // moved here closes them at the current bar's left time.
                    foreach (var zone in historyZonesCache)
                    {
                        if (zone.IsFinished)
                            continue;

                        zone.IsFinished = true;
                        zone.RightTime = historyItem.TicksLeft;
                    }

                    {// Cache the single-level zones of this bar
                        // The cache takes the generator's list for this bar, replacing what an
                        // earlier Update of the same bar left, so only the latest result for the
                        // bar is kept.
                        if (zoneGenerator.Zones.Count > 0)
                        {
                            realTimeZonesCache = zoneGenerator.Zones;
                        }
                        else
                        {
                            realTimeZonesCache.Clear();
                        }
                    }

                    {// Cache the stacked zones of this bar
                        if (realtimeZoneGenerator.Zones.Count > 0)
                        {
                            stackedRealTimeZonesCache = realtimeZoneGenerator.Zones;
                            // A stacked zone lying wholly at or above the body top, or at or below
                            // the body bottom, is marked as on the tail. Example: open 100, close
                            // 101, zone 101.25–101.5: 101.25 ≥ 101, so OnTail is set.
                            foreach (var zone in stackedRealTimeZonesCache)
                            {
                                if (zone.LeftTime == historyItem.TicksLeft)
                                {
                                    double high2 = Math.Max(open, close);
                                    double low2 = Math.Min(open, close);
                                    if (zone.BottomPrice >= high2 || zone.TopPrice <= low2)
                                    {
                                        zone.OnTail = true;
                                    }
                                    else
                                    {
                                        zone.OnTail = false;
                                    }
                                }
                            }
                        }
                        else
                        {
                            stackedRealTimeZonesCache.Clear();
                        }
                    }
                    priceLevels.Clear();
                    {// Confirm trend state
                        // Trend counts chain from the previous bar's cache. A higher high than the
                        // previous bar copies its count plus one, but only while this bar is still
                        // at the initial 1, so repeated updates do not keep adding. A high that is
                        // not higher resets the count to 1. Example: previous count 3, a higher
                        // high gives 4, and later updates leave 4. Lows work the same way with a
                        // lower low.
                        if (previousHistoryItem != null)
                        {
                            double prevRightHigh = previousHistoryItem[PriceType.High];
                            double prevRightLow = previousHistoryItem[PriceType.Low];
                            if (prevRightHigh < barHigh)
                            {
                                if (barCache.HighTrendCount == BarImbalanceCache.InitialTrendCount && BarCaches.TryGetValue(previousHistoryItem.TicksLeft, out var barCacheHT))
                                {
                                    barCache.HighTrendCount = barCacheHT.HighTrendCount + 1;
                                }
                            }
                            else if (barCache.HighTrendCount != BarImbalanceCache.InitialTrendCount)
                            {
                                barCache.HighTrendCount = BarImbalanceCache.InitialTrendCount;
                            }

                            if (prevRightLow > barLow)
                            {
                                if (barCache.LowTrendCount == BarImbalanceCache.InitialTrendCount && BarCaches.TryGetValue(previousHistoryItem.TicksLeft, out var barCacheHT))
                                {
                                    barCache.LowTrendCount = barCacheHT.LowTrendCount + 1;
                                }
                            }
                            else if (barCache.LowTrendCount != BarImbalanceCache.InitialTrendCount)
                            {
                                barCache.LowTrendCount = BarImbalanceCache.InitialTrendCount;
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Errors in one bar are logged and swallowed, so Calculate carries on with the
                // next bar.
                TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log(ex, g.qf.넌넍());
            }
        }

        /// <summary>
        /// Rebuilds everything from bar 0. The working caches get new lists, so lists already
        /// published are not emptied while the replay runs. Each bar is then replayed with
        /// forceUpdate and its predecessor, and the result is published once at the end.
        /// </summary>
        public void Calculate(HistoricalData historicalData, double tickSize, int gapTicks)
        {
            IsFullUpdated = false;
            stackedHistoryZonesCache = new List<ImbalanceZone>();
            stackedRealTimeZonesCache = new List<ImbalanceZone>();
            historyZonesCache = new List<ImbalanceZone>();
            realTimeZonesCache = new List<ImbalanceZone>();

            IHistoryItem previousRightHistoryItem = default;
            for (int i = 0; i < historicalData.Count; i++)
            {
                var rightHistoryItem = historicalData[i, SeekOriginHistory.Begin];
                Update(rightHistoryItem, previousRightHistoryItem, i, tickSize, gapTicks, true);

                previousRightHistoryItem = rightHistoryItem;
            }

            PublishZones();

            IsFullUpdated = true;
        }

        /// <summary>
        /// Swaps the working results into the public properties under the lock. Stacked lists are
        /// handed over by reference, while single-level zones are regrouped into new dictionaries
        /// keyed by LeftTime, the bar that created them.
        /// </summary>
        public void PublishZones()
        {
            lock (syncRoot)
            {
                StackedHistoryZones = stackedHistoryZonesCache;
                StackedRealTimeZones = stackedRealTimeZonesCache;

                HistoryZones = historyZonesCache.GroupBy(x => x.LeftTime).ToDictionary
                (
                    x => x.Key, 
                    x => x.ToList()
                );

                RealTimeZones = realTimeZonesCache.GroupBy(x => x.LeftTime).ToDictionary
                (
                    x => x.Key,
                    x => x.ToList()
                );
            }
        }

        internal void Clear()
        {
            // When no bar cache exists, nothing is cleared, including the zone lists.
            if (BarCaches.Count > 0)
            {
                foreach (var priceLevelCache in BarCaches.Values)
                {
                    priceLevelCache?.PriceLevelCache?.Clear();
                }

                BarCaches.Clear();

                StackedHistoryZones?.Clear();
                StackedRealTimeZones?.Clear();
                stackedHistoryZonesCache?.Clear();
                stackedRealTimeZonesCache?.Clear();
                HistoryZones?.Clear();
                RealTimeZones?.Clear();
                historyZonesCache?.Clear();
                realTimeZonesCache?.Clear();
            }
        }
    }
}
