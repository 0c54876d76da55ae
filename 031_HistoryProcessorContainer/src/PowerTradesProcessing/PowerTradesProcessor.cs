/*
 * Turns a stream of trades into power-trades zones. Process infers each trade's tick direction,
 * applies the side filter, appends the trade to a buffer and calls ProcessTrade. ProcessTrade
 * grows the current PowerTradesZone until a trade reaches the zone's time limit, then checks the
 * zone against volume, height, delta and basis-ratio thresholds. A zone that passes is emitted;
 * one that fails is discarded and rebuilt by replaying the buffered trades after its start. The
 * buffer is trimmed only while no zone is open, because zone indices point into it.
 */
namespace PowerTradesProcessing
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.PowerTrades;
    using TradingPlatform.BusinessLayer.Utils;

    internal class PowerTradesProcessor : IDisposable
    {
        /// <summary>
        /// Trades that passed the side filter, oldest first; StartIndex and EndIndex of a zone
        /// index into this list.
        /// </summary>
        private List<TradeItem> trades;
        /// <summary>
        /// The newest buffered trade; its time anchors the trim window in Process.
        /// </summary>
        private TradeItem lastFilteredTrade;
        private PowerTradesZone currentZone;
        /// <summary>
        /// The last trade seen, filtered or not; direction inference compares against it.
        /// </summary>
        private TradeItem previousTrade;
        private readonly IPowerTradesBaseSettings settings;
        /// <summary>
        /// Half the zone height in price units. The three intervals below are in DateTime ticks
        /// (100 ns), derived from settings given in seconds.
        /// </summary>
        private double priceRange;
        private double timeIntervalTicks;
        private double basisIntervalTicks;
        private double maxIntervalTicks;
        private bool isInitialized;
        private Symbol symbol;
        private bool useCustomTickSize;
        private double customTickSize;

        public Symbol Symbol { get => this.symbol; internal set => this.symbol = value; }

        public bool UseCustomTickSize { get => this.useCustomTickSize; internal set => this.useCustomTickSize = value; }

        /// <summary>
        /// The custom value when UseCustomTickSize is on, otherwise the symbol's tick size. The
        /// setter stores the custom value either way.
        /// </summary>
        public double CurrentTickSize
        {
            get
            {
                if (this.UseCustomTickSize)
                {
                    return this.customTickSize;
                }
                else
                {
                    return this.Symbol.TickSize;
                }
            }
            set { this.customTickSize = value; }
        }


        /// <summary>
        /// The constructor's Initialize runs before Symbol can be assigned, so priceRange stays 0
        /// until Initialize is called again.
        /// </summary>
        public PowerTradesProcessor(IPowerTradesBaseSettings settings)
        {
            this.trades = new List<TradeItem>();

            this.settings = settings;
            this.Initialize();
        }

        public IList<IPowerTradesHistoryItem> Process(TradeItem item)
        {
            // Only trades still marked Nochange get a direction. A higher price gives UpTick, a
            // lower one DownTick, and an equal price inherits the previous trade's direction. For
            // example, 100 then 101 gives UpTick, and a following 101 stays UpTick.
            if (this.previousTrade != null && item.Direction == TickDirection.Nochange)
            {
                if (this.previousTrade.Price < item.Price)
                {
                    item.Direction = TickDirection.UpTick;
                }
                else if (this.previousTrade.Price > item.Price)
                {
                    item.Direction = TickDirection.DownTick;
                }
                else
                {
                    item.Direction = this.previousTrade.Direction;
                }
            }

            // This is updated even for trades the side filter rejects, so direction is always
            // relative to the last trade seen.
            this.previousTrade = item;

            IList<IPowerTradesHistoryItem> completedItems = null;

            // None passes every trade, Up passes only UpTick and Down passes only DownTick.
            // Rejected trades are neither buffered nor processed.
            if ((this.settings.FiltrationSide == PowerTradesFiltrationSide.None) ||
                (this.settings.FiltrationSide == PowerTradesFiltrationSide.Up && item.Direction == TickDirection.UpTick) ||
                (this.settings.FiltrationSide == PowerTradesFiltrationSide.Down && item.Direction == TickDirection.DownTick))
            {
                this.lastFilteredTrade = item;
                this.trades.Add(item);

                // The index passed is the new trade's position at the end of the buffer.
                completedItems = this.ProcessTrade(item, this.trades.Count - 1);

                // When no zone is open, trades older than maxIntervalTicks before the newest are
                // dropped from the front. For example, with an interval of 60 s and the newest
                // trade at t=100 s, trades before t=40 s are removed.
                if (this.currentZone == null && this.lastFilteredTrade != null)
                {
                    var mintime = this.lastFilteredTrade.Time.Ticks - this.maxIntervalTicks;

                    while (this.trades.Count > 0)
                    {
                        if (this.trades.First().Time.Ticks >= mintime)
                        {
                            break;
                        }

                        this.trades.Remove(this.trades.First());
                    }
                }
            }

            return completedItems;
        }

        /// <summary>
        /// Returns null when nothing completes, or when Initialize has not finished.
        /// </summary>
        private IList<IPowerTradesHistoryItem> ProcessTrade(TradeItem item, int index)
        {
            List<IPowerTradesHistoryItem> result = null;

            if (this.isInitialized == false)
            {
                return result;
            }

            if (this.currentZone != null)
            {
                // The zone closes once a trade reaches its right limit (left time plus
                // timeIntervalTicks). The triggering trade is not part of the closed zone.
                if (item.Time.Ticks >= this.currentZone.RightMaxRangeTicks)
                {
                    var isHistoryItemSatisfiesFilter = this.IsMainFilterSatisfied((IPowerTradesHistoryItem)this.currentZone.HistoryItem);

                    var isBasisRatioItemSatisfiesFilter = false;
                    if (isHistoryItemSatisfiesFilter)
                    {
                        // The basis ratio is computed only after the main filter passes, since it
                        // scans the buffer.
                        this.currentZone.HistoryItem.BasisRatioPercent = this.CalculateBasisRatio(this.currentZone.EndIndex, this.basisIntervalTicks, this.currentZone.HistoryItem.CumulativeVolume);
                        isBasisRatioItemSatisfiesFilter = this.IsBasisRatioFilterSatisfied((IPowerTradesHistoryItem)this.currentZone.HistoryItem);
                    }

                    if (isHistoryItemSatisfiesFilter && isBasisRatioItemSatisfiesFilter)
                    {
                        var historyItem = this.currentZone.HistoryItem;

                        if (result == null)
                        {
                            result = new List<IPowerTradesHistoryItem>();
                        }

                        result.Add(historyItem);
                        this.CloseZone();

                        // The loop walks backwards and stops at the first trade older than
                        // mintime, keeping that trade too; if none is older, mininedex ends at 0.
                        // For example, with times 10, 40, 70, 100 s, the item at 100 and a 50 s
                        // interval, mintime is 50, the loop stops at 40 (index 1), and 40, 70, 100
                        // remain.
                        var mintime = item.Time.Ticks - this.maxIntervalTicks;

                        var mininedex = 0;
                        for (var i = this.trades.Count - 1; i >= 0; i--)
                        {
                            mininedex = i;
                            if (this.trades[i].Time.Ticks < mintime)
                            {
                                break;
                            }
                        }

                        // Counting from the end lets index survive removal from the front. For
                        // example, count 4 and index 3 give prevIndex 1; after the cut, count 3
                        // gives index 2. The item then falls through and opens a new zone.
                        var prevIndex = this.trades.Count - index;

                        this.trades = this.trades.GetRange(mininedex, this.trades.Count - mininedex).ToList();
                        index = this.trades.Count - prevIndex;
                    }
                    else
                    {
                        // A rejected zone is dropped, and the buffered trades after its start that
                        // lie within timeIntervalTicks of the current trade are replayed. Because
                        // the current trade is last in the buffer, it is replayed too.
                        var startIndex = this.currentZone.StartIndex;

                        this.CloseZone();

                        for (var i = startIndex + 1; i < this.trades.Count; i++)
                        {
                            if ((this.trades[i].Time.Ticks + this.timeIntervalTicks) >= item.Time.Ticks)
                            {
                                var items = this.ProcessTrade(this.trades[i], i);

                                if (items != null)
                                {
                                    if (result == null)
                                    {
                                        result = new List<IPowerTradesHistoryItem>();
                                    }

                                    result.AddRange(items);
                                }
                            }
                        }

                        // Returning here skips the code below, so the current trade is not added a
                        // second time after its replay.
                        return result;
                    }
                }
            }

            // Trades outside the volume bounds join no zone, but they stay buffered and still
            // count toward basis volume.
            if (this.IsVolumeAllowed(item.Volume))
            {
                if (this.currentZone == null)
                {
                    this.currentZone = new PowerTradesZone(item, index, this.settings.FilteringVolumeBySamePrice, this.settings.DeltaCalculationType, this.priceRange, this.timeIntervalTicks);
                }
                else
                {
                    this.currentZone.Add(item, index, this.settings.DeltaCalculationType);
                }
            }

            return result;
        }

        /// <summary>
        /// Resets state and derives the intervals. priceRange equals tick size × ceil(MaxZoneHeight
        /// / 2); for example, tick 0.25 and MaxZoneHeight 5 give ceil(2.5) = 3, so 0.75 on each
        /// side. Without a Symbol, priceRange keeps its previous value.
        /// </summary>
        internal void Initialize()
        {
            this.Clear();

            this.timeIntervalTicks = this.settings.TimeInterval * TimeSpan.TicksPerSecond;
            this.basisIntervalTicks = this.settings.BasisVolumeInterval * TimeSpan.TicksPerSecond;
            this.maxIntervalTicks = Math.Max(this.basisIntervalTicks, this.timeIntervalTicks);
            if (this.Symbol != null)
            {
                this.priceRange = this.CurrentTickSize * Math.Ceiling(this.settings.MaxZoneHeight / 2);
            }

            this.isInitialized = true;
        }

        /// <summary>
        /// Leaves the processor uninitialized; only Initialize sets the flag again.
        /// </summary>
        private void Clear()
        {
            this.currentZone?.Release();

            this.trades.Clear();

            this.lastFilteredTrade = null;
            this.currentZone = null;
            this.previousTrade = null;

            this.isInitialized = false;
        }

        public void Dispose()
        {
            this.Clear();
            this.Symbol = null;
        }

        /// <summary>
        /// Requires cumulative volume ≥ TotalVolume, a height in ticks ≥ MinZoneHeight and
        /// |DeltaPercent| ≥ DeltaFilter. For example, a high of 101 and a low of 100 at tick 0.25
        /// give a height of 4.
        /// </summary>
        private bool IsMainFilterSatisfied(IPowerTradesHistoryItem item)
        {
            if (item.CumulativeVolume < this.settings.TotalVolume)
            {
                return false;
            }

            if (((item.MaxPrice - item.MinPrice) / this.CurrentTickSize) < this.settings.MinZoneHeight)
            {
                return false;
            }

            if (Math.Abs(item.DeltaPercent) < this.settings.DeltaFilter)
            {
                return false;
            }

            return true;
        }

        private bool IsBasisRatioFilterSatisfied(IPowerTradesHistoryItem item)
        {
            if (item.BasisRatioPercent < this.settings.BasisRatioFilter)
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Sums the volume of buffered trades backwards from the zone's last trade while they lie
        /// within the given interval (basisIntervalTicks), including the zone's own trades. It
        /// returns zone volume as a percentage of that sum, rounded to 2 places, and NaN when the
        /// sum is zero. For example, 300 against 1200 gives 25.
        /// </summary>
        private double CalculateBasisRatio(int itemEndIndex, double rangeVolume, double historyItemCumulativeVolume)
        {
            var baseVolume = 0d;

            var onLeftBasisTime = this.trades[itemEndIndex].Time.Ticks - rangeVolume;

            for (var i = itemEndIndex; i >= 0; i--)
            {
                var pPair = this.trades[i];

                if (pPair.Time.Ticks < onLeftBasisTime)
                {
                    break;
                }

                baseVolume += pPair.Volume;
            }

            if (!baseVolume.IsNanOrDefault())
            {
                return Math.Round((historyItemCumulativeVolume / baseVolume) * 100, 2);
            }

            return double.NaN;
        }

        /// <summary>
        /// Both bounds are inclusive.
        /// </summary>
        internal bool IsVolumeAllowed(double volume)
        {
            return volume >= this.settings.MinTradeVolume && volume <= this.settings.MaxTradeVolume;
        }

        /// <summary>
        /// Release drops the zone's item reference before the zone itself is forgotten.
        /// </summary>
        private void CloseZone()
        {
            this.currentZone?.Release();
            this.currentZone = null;
        }
    }
}
