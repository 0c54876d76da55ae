/*
 * Keeps a tick history of one symbol for a DOM surface chart. Live quotes, trades and level 2
 * updates arrive through the symbol's events and the base class. Periodic OnTimerTick calls
 * refresh the book, trim old items and start pending history loads. The processor made in
 * CreateHistoryProcessor holds the book state that Level2Count, CustomTickSize, Bids and Asks
 * forward to. At an aggregation level above 1, a grouped list is kept beside the raw items, and
 * Count and the indexer read from it. History loading waits for the first live quote and the first
 * live trade, because their times end the requests, and the loaded items go in front of the live
 * ones.
 */
#region Imports
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;
#endregion

namespace TradingPlatform.PresentationLayer.Renderers.Chart.DomSurface
{
    public class DomSurfaceHistoricalData : HistoricalData
    {
        #region 构造函数

        /// <summary>
        /// Requests tick-aggregated history of the Last type for the given symbol.
        /// </summary>
        public DomSurfaceHistoricalData(Symbol symbol) : base(new HistoryRequestParameters { Symbol = symbol, Aggregation = new HistoryAggregationTick(HistoryType.Last)})
        {}

        #endregion

        #region 实现

        /// <summary>
        /// Raised from OnTimerTick whenever a refresh takes the book from no bids and no asks to
        /// having some.
        /// </summary>
        public event Action Level2DataInitialized
        {
            add => level2DataInitialized += value;
            remove => level2DataInitialized -= value;
        }

        /// <summary>
        /// Raised by OnHistoryLoaded after the grouped list is rebuilt. This happens both when
        /// history was inserted and when HistoryFromTime is default and nothing is loaded.
        /// </summary>
        public event Action HistoryLoaded
        {
            add => historyLoaded += value;
            remove => historyLoaded -= value;
        }

        #endregion

        #region Fields        

        private DateTime _HistoryFromTime;
        private bool _IsHistoryLoadingNow;
        private Action level2DataInitialized;
        private Action historyLoaded;
        /// <summary>
        /// Invoked with the number of items removed from the visible series: groups when
        /// aggregated, raw items otherwise.
        /// </summary>
        private Action<int> itemsCutted;

        private 너.DomSurfaceHistoryProcessor domProcessor;
        private Interval<DateTime> initialInterval;
        private bool isInitialized;
        private bool isTimerTickProcessing;
        private int tickCounter;
        /// <summary>
        /// Groups shown when currentAggregationLevel is above 1, and null at level 1. It is read
        /// and written under itemsLocker.
        /// </summary>
        private List<DomSurfaceHistoryItem> aggregatedItems;
        /// <summary>
        /// Position of the next raw item within the current group, from 0 to the level minus 1. It
        /// carries over from Aggregate into later AddNewItem calls, so a partial group keeps
        /// filling.
        /// </summary>
        private int aggregationCounter;
        /// <summary>
        /// Aggressor of the last completed group, used when buy and sell volume tie.
        /// </summary>
        private AggressorFlag lastAggressor;
        /// <summary>
        /// Set by HistoryFromTime and Reload. OnTimerTick clears it and starts LoadHistory once
        /// both first live times are known.
        /// </summary>
        private bool needReload;
        private bool isForceReload;
        /// <summary>
        /// Time of the first quote, level 2 or DOM update after initialization. It ends the bid/ask
        /// history request.
        /// </summary>
        private DateTime? firstQuoteTime;
        /// <summary>
        /// Time of the first trade after initialization. It ends the trade history request.
        /// </summary>
        private DateTime? firstLastTime;
        /// <summary>
        /// Number of back-loaded items at the front of the raw list, so a reload can cut them
        /// before inserting new history.
        /// </summary>
        private int loadedHistoryCount;
        private CancellationTokenSource cancellationTokenSource;

        #endregion

        #region Properties

        /// <summary>
        /// Forwards to the processor without a null check, so it needs CreateHistoryProcessor to
        /// have run.
        /// </summary>
        public int Level2Count 
        {
            get => domProcessor.Level2Count; 
            set => domProcessor.Level2Count = value;
        }

        public double CustomTickSize
        {
            get => domProcessor.CustomTickSize;
            set => domProcessor.CustomTickSize = value;
        }

        /// <summary>
        /// Start of the back-loaded history; default means none is loaded. Only a changed value
        /// schedules a reload.
        /// </summary>
        public DateTime HistoryFromTime 
        {
            get => _HistoryFromTime;
            set
            {
                if (_HistoryFromTime == value)
                {
                    return;
                }

                _HistoryFromTime = value;
                needReload = true;
            }
        }

        public bool IsHistoryLoadingNow
        {
            get => _IsHistoryLoadingNow;
            private set => _IsHistoryLoadingNow = value;
        }

        internal Level2Item[] Bids => domProcessor?.Bids;
        internal Level2Item[] Asks => domProcessor?.Asks;

        #endregion

        #region Live data processing

        /// <summary>
        /// Raw item limit. TrimItems lets the series grow to 1.5 times this before cutting it back
        /// to the limit.
        /// </summary>
        int maxPointCount = 1000000;
        public int MaxPointCount
        {
            get => maxPointCount;
            set
            {
                maxPointCount = value;
                // Makes the next OnTimerTick land on a multiple of 100, so the new limit is
                // applied at once.
                tickCounter = 99;
            }
        }

        /// <summary>
        /// Counts groups when aggregated, so Count and the indexer always refer to the same list.
        /// </summary>
        public override int Count
        {
            get
            {
                if (!IsAggregated)
                {
                    return base.Count;
                }

                return aggregatedItems.Count;
            }
        }

        /// <summary>
        /// Called on every 100th timer tick. Example with MaxPointCount 1,000,000: nothing happens
        /// up to 1,500,000 raw items, and at 1,500,001 items, 500,001 are cut. In the aggregated
        /// branch, the raw cut reduces loadedHistoryCount, then the groups are rebuilt and the
        /// event reports how many groups were lost.
        /// </summary>
        void TrimItems()
        {
            tickCounter = 0;
            int cutCount, countBefore;
            cutCount = 0;

            if (IsAggregated)
            {
                if (base.Count > MaxPointCount * 1.5)
                {
                    int aggregatedCountBefore = this.Count;

                    cutCount = base.Count - MaxPointCount;
                    CutItems(cutCount);

                    loadedHistoryCount = Math.Max(0, loadedHistoryCount - cutCount);

                    Aggregate(currentAggregationLevel, true);

                    // Measured in groups, so the event count uses the same units as Count.
                    cutCount = aggregatedCountBefore - Count;
                }
            }
            else
            {
                if (this.Count > MaxPointCount * 1.5)
                {
                    countBefore = this.Count;

                    CutItems(this.Count - MaxPointCount);

                    cutCount = countBefore - Count;

                    // The cut removes the oldest items, which are the back-loaded history.
                    loadedHistoryCount = Math.Max(0, loadedHistoryCount - cutCount);
                }
            }

            if (cutCount > 0)
            {
                itemsCutted?.Invoke(cutCount);
            }
        }

        public bool IsAggregated => currentAggregationLevel > 1;

        int currentAggregationLevel = 1;

        /// <summary>
        /// Level 1 drops the grouped list. Any other level rebuilds it under itemsLocker. With
        /// forceAddResult false, only complete groups are added, so a trailing partial group stays
        /// in currentAggregatedItem with aggregationCounter above zero. The next AddNewItem then
        /// adds that group. force rebuilds at an unchanged level, which TrimItems and
        /// OnHistoryLoaded use after the raw list changes.
        /// </summary>
        public void Aggregate(int aggregationLevel, bool force)
        {
            if (currentAggregationLevel == aggregationLevel && !force)
            {
                return;
            }

            lock (itemsLocker)
            {
                if (aggregationLevel == 1)
                {
                    aggregatedItems = null;
                    currentAggregationLevel = 1;
                    return;
                }

                List<DomSurfaceHistoryItem> list = new List<DomSurfaceHistoryItem>();

                aggregationCounter = 0;
                foreach (var historyItem in this.ToList())
                {
                    AggregateItem((DomSurfaceHistoryItem)historyItem, aggregationLevel, list, false);
                }

                aggregatedItems = list;
                currentAggregationLevel = aggregationLevel;
            }
        }

        DomSurfaceAggregatedHistoryItem currentAggregatedItem = new();
        TickDirection lastTickDirection = TickDirection.None;

        /// <summary>
        /// Folds one raw item into currentAggregatedItem. At counter 0 a new group object is
        /// created. Each later item updates price, sizes and flags, and the item at counter amount
        /// minus 1 completes the group and resets the counter. With forceAddResult, the group
        /// enters result as soon as it starts and is then updated in place, and the reference check
        /// keeps it from being added twice.
        /// </summary>
        void AggregateItem(DomSurfaceHistoryItem historyItem, int amount, List<DomSurfaceHistoryItem> result, bool forceAddResult)
        {
            AggressorFlag aggressor;
            TickDirection tickDirection;

            if (aggregationCounter == 0)
            {
                currentAggregatedItem = new DomSurfaceAggregatedHistoryItem
                {
                    TicksLeft = historyItem.TicksLeft,
                    Last = historyItem.Last,
                    LastSize = historyItem.LastSize
                };

                // An item counts as buying when its aggressor is Buy or its tick went up. Anything
                // else, including NotSet without an up tick, counts as selling.
                if (historyItem.Aggressor == AggressorFlag.Buy || historyItem.LastTickDirection == TickDirection.Up)
                {
                    currentAggregatedItem.BuyLastSize += historyItem.LastSize;
                }
                else
                {
                    currentAggregatedItem.SellLastSize += historyItem.LastSize;
                }

                // The side with more volume sets the group's aggressor and direction. A tie keeps
                // those of the previous completed group.
                if (currentAggregatedItem.BuyLastSize > currentAggregatedItem.SellLastSize)
                {

                    aggressor = AggressorFlag.Buy;
                    tickDirection = TickDirection.Up;
                }
                else if (currentAggregatedItem.BuyLastSize < currentAggregatedItem.SellLastSize)
                {

                    aggressor = AggressorFlag.Sell;
                    tickDirection = TickDirection.Down;
                }
                else
                {

                    aggressor = lastAggressor;
                    tickDirection = lastTickDirection;

                }

                currentAggregatedItem.Aggressor = aggressor;
                currentAggregatedItem.LastTickDirection = tickDirection;
                currentAggregatedItem.VolumeAnalysisData = historyItem.VolumeAnalysisData == null ? null : new VolumeAnalysisData { TimeLeft = historyItem.VolumeAnalysisData.TimeLeft };
                currentAggregatedItem.VolumeAnalysisData?.Combine(historyItem.VolumeAnalysisData);

                if (forceAddResult)
                {
                    // Quote fields and book arrays come from the newest item in the group, so a
                    // live group shows the latest bid, ask and book.
                    currentAggregatedItem.Bid = historyItem.Bid;
                    currentAggregatedItem.Ask = historyItem.Ask;

                    currentAggregatedItem.BidSize = historyItem.BidSize;
                    currentAggregatedItem.AskSize = historyItem.AskSize;

                    currentAggregatedItem.Bids = historyItem.Bids;
                    currentAggregatedItem.Asks = historyItem.Asks;

                    result.Add(currentAggregatedItem);
                }

                aggregationCounter++;
                return;
            }

            // A Last of 0 means the item has no trade price. It only fills the group price when
            // the group has none, and otherwise leaves it unchanged.
            if (currentAggregatedItem.Last == 0 && historyItem.Last != 0)
            {
                currentAggregatedItem.Last = historyItem.Last;
            }
            else if (currentAggregatedItem.Last != 0 && historyItem.Last != 0)
            {
                // Size-weighted average price. Example: a group at 100 with size 2, plus an item
                // at 102 with size 1, gives (200 + 102) / 3 ≈ 100.67.
                currentAggregatedItem.Last = (currentAggregatedItem.Last * currentAggregatedItem.LastSize + historyItem.Last * historyItem.LastSize) / (currentAggregatedItem.LastSize + historyItem.LastSize);
            }

            currentAggregatedItem.LastSize += historyItem.LastSize;

            if (historyItem.Aggressor == AggressorFlag.Buy || historyItem.LastTickDirection == TickDirection.Up)
            {
                currentAggregatedItem.BuyLastSize += historyItem.LastSize;
            }
            else
            {
                currentAggregatedItem.SellLastSize += historyItem.LastSize;
            }

            if (currentAggregatedItem.VolumeAnalysisData == null)
            {
                currentAggregatedItem.VolumeAnalysisData = historyItem.VolumeAnalysisData == null ? null : new VolumeAnalysisData { TimeLeft = historyItem.VolumeAnalysisData.TimeLeft };
                currentAggregatedItem.VolumeAnalysisData?.Combine(historyItem.VolumeAnalysisData);
            }
            else if (historyItem.VolumeAnalysisData != null)
            {
                // The group holds its own copy of the figures, so combining leaves the raw
                // items' VolumeAnalysisData as they were.
                currentAggregatedItem.VolumeAnalysisData.Combine(historyItem.VolumeAnalysisData);
            }

            if (currentAggregatedItem.BuyLastSize > currentAggregatedItem.SellLastSize)
            {

                aggressor = AggressorFlag.Buy;
                tickDirection = TickDirection.Up;
            }
            else if (currentAggregatedItem.BuyLastSize < currentAggregatedItem.SellLastSize)
            {

                aggressor = AggressorFlag.Sell;
                tickDirection = TickDirection.Down;
            }
            else
            {

                aggressor = lastAggressor;
                tickDirection = lastTickDirection;

            }

            currentAggregatedItem.Aggressor = aggressor;
            currentAggregatedItem.LastTickDirection = tickDirection;

            // True for the item that fills the group. Example with amount 3: the items at counters
            // 0, 1 and 2 form one group, and the third one completes it.
            bool passThrough = aggregationCounter == amount - 1;
            if (forceAddResult || passThrough)
            {
                currentAggregatedItem.Bid = historyItem.Bid;
                currentAggregatedItem.Ask = historyItem.Ask;

                currentAggregatedItem.BidSize = historyItem.BidSize;
                currentAggregatedItem.AskSize = historyItem.AskSize;

                currentAggregatedItem.Bids = historyItem.Bids;
                currentAggregatedItem.Asks = historyItem.Asks;

                if (result.Count == 0)
                {
                    result.Add(currentAggregatedItem);
                }
                else
                {
                    if (result[result.Count - 1] != currentAggregatedItem)
                    {
                        result.Add(currentAggregatedItem);
                    }
                }
            }

            if (passThrough)
            {
                // Saved only when a group completes, so a tie in the next group falls back to this
                // group's side.
                lastAggressor = currentAggregatedItem.Aggressor;
                lastTickDirection = currentAggregatedItem.LastTickDirection;
                aggregationCounter = 0;
            }
            else
            {
                aggregationCounter++;
            }
        }

        /// <summary>
        /// Calls Reload, then stores the span of the items' first and last TimeLeft in
        /// initialInterval, so the list is expected oldest first, and adds each item. Any exception
        /// is swallowed and stops the loop, such as one from an item that is not a
        /// DomSurfaceHistoryItem. isInitialized is set in every case, so the live handlers start
        /// working from here on.
        /// </summary>
        public void Initialize(List<IHistoryItem> initialItems)
        {
            try
            {
                Reload();

                if (initialItems != null && initialItems.Any())
                {
                    initialInterval = new Interval<DateTime>(initialItems.First().TimeLeft, initialItems.Last().TimeLeft);
                    foreach (var historyItem in initialItems.Cast<DomSurfaceHistoryItem>())
                    {
                        AddNewItem(historyItem);
                    }
                }
            }
            catch
            { }
            finally
            {
                isInitialized = true;
            }
        }

        private bool HasLevel2Data()
        {
            return (Bids?.Any() ?? false) || (Asks?.Any() ?? false);
        }

        /// <summary>
        /// Skips the call before initialization and while a previous tick is still running. The
        /// try/finally always releases that guard.
        /// </summary>
        public void OnTimerTick()
        {
            if (!isInitialized || isTimerTickProcessing)
            {
                return;
            }

            try
            {
                isTimerTickProcessing = true;

                bool hasData = HasLevel2Data();
                domProcessor?.Refresh();

                if (!hasData && HasLevel2Data())
                {
                    level2DataInitialized?.Invoke();
                }

                if (++tickCounter % 100 == 0)
                {
                    TrimItems();
                }

                // Both first live times are needed because LoadHistory ends its requests at them.
                // needReload is cleared before the task starts, so a later change schedules a new
                // load.
                if (needReload && firstQuoteTime.HasValue && firstLastTime.HasValue)
                {
                    needReload = false;
                    Task.Run(() => LoadHistory());
                }
            }
            finally
            {
                isTimerTickProcessing = false;
            }
        }

        /// <summary>
        /// Keeps the processor in domProcessor as well as returning it to the base class, so the
        /// book properties and Refresh reach that same object.
        /// </summary>
        protected override IHistoryProcessor CreateHistoryProcessor()
        {
            domProcessor = new 너.DomSurfaceHistoryProcessor();
            domProcessor.Initialize(Parameters.Copy);
            return domProcessor;
        }

        protected override void SubscribeSymbol()
        {
            if (Symbol == null)
            {
                return;
            }

            Symbol.NewQuote += Symbol_NewQuote;
            Symbol.NewLast += Symbol_NewLast;
            Symbol.NewLevel2 += Symbol_NewLevel2;
        }

        protected override void UnSubscribeSymbol()
        {
            if (Symbol == null)
            {
                return;
            }

            Symbol.NewQuote -= Symbol_NewQuote;
            Symbol.NewLast -= Symbol_NewLast;
            Symbol.NewLevel2 -= Symbol_NewLevel2;
        }

        /// <summary>
        /// When aggregated, the item is folded into the grouped list under itemsLocker before the
        /// base class stores the raw item.
        /// </summary>
        protected override void AddNewItem(IHistoryItem historyItem, bool updateIndicators = true, HistoryEventArgs e = null)
        {
            if (IsAggregated)
            {
                lock (itemsLocker)
                {
                    AggregateItem((DomSurfaceHistoryItem)historyItem, currentAggregationLevel, aggregatedItems, true);
                }
            }

            base.AddNewItem(historyItem, updateIndicators, e);
        }

        /// <summary>
        /// Ignored until Initialize has finished. Either part can be null, and the first one
        /// present sets firstQuoteTime.
        /// </summary>
        private void Symbol_NewLevel2(Symbol s, Level2Quote level2Quote, DOMQuote domQuote)
        {
            if (!isInitialized)
            {
                return;
            }

            if (level2Quote != null)
            {
                firstQuoteTime ??= level2Quote.Time;
                domProcessor?.ProcessQuote(level2Quote);
            }

            if (domQuote != null)
            {
                firstQuoteTime ??= domQuote.Time;
                domProcessor?.ProcessQuote(domQuote);
            }
        }

        protected override void ProcessQuote(Quote quote)
        {
            if (!isInitialized)
            {
                return;
            }

            // Only the first quote after initialization is recorded; later ones leave the time
            // unchanged.
            firstQuoteTime ??= quote.Time;

            base.ProcessQuote(quote);
        }

        protected override void ProcessLast(Last last)
        {
            if (!isInitialized)
            {
                return;
            }

            firstLastTime ??= last.Time;

            base.ProcessLast(last);
        }

        #endregion

        #region History manipulations

        public event Action<int> ItemsCutted
        {
            add => itemsCutted += value;
            remove => itemsCutted -= value;
        }

        public override void Dispose()
        {
            cancellationTokenSource?.Cancel();
            base.Dispose();
        }

        /// <summary>
        /// When aggregated, reads the grouped list under itemsLocker. From the end, offset 0 is the
        /// newest group. From the start, an offset at or past the count gives null.
        /// </summary>
        public override IHistoryItem this[int offset, SeekOriginHistory origin = SeekOriginHistory.End]
        {
            get
            {
                if (IsAggregated)
                {
                    IHistoryItem result = null;

                    lock (itemsLocker)
                    {
                        if (origin == SeekOriginHistory.End)
                        {
                            result = aggregatedItems[Count - 1 - offset];
                        }
                        else if (offset < aggregatedItems.Count)
                        {
                            result = aggregatedItems[offset];
                        }
                    }

                    return result;
                }

                return base[offset, origin];
            }
        }

        /// <summary>
        /// Only schedules the load, which runs on a later OnTimerTick. forceReload goes into the
        /// history requests and is reset when the load ends.
        /// </summary>
        public void Reload(bool forceReload)
        {
            isForceReload = forceReload;
            needReload = true;
        }

        /// <summary>
        /// Runs on the thread pool. Earlier back-loaded items are cut first, so a reload replaces
        /// history instead of stacking it. Each request ends at the first live time of its type.
        /// When initial items exist, it ends at the earlier of that time and their start, and a
        /// start time inside their span loads nothing. The processor merges both histories, and the
        /// result is inserted before all existing items and counted in loadedHistoryCount.
        /// </summary>
        void LoadHistory()
        {
            try
            {
                if (!firstQuoteTime.HasValue || !firstLastTime.HasValue)
                {
                    return;
                }

                if (loadedHistoryCount > 0)
                {
                    CutItems(loadedHistoryCount);
                    loadedHistoryCount = 0;
                }

                if (HistoryFromTime == default)
                {
                    OnHistoryLoaded();
                    return;
                }

                IsHistoryLoadingNow = true;

                DateTime toTimeEndq = firstQuoteTime.Value;
                DateTime toTimeC = firstLastTime.Value;

                if (initialInterval != default)
                {
                    if (HistoryFromTime >= initialInterval.From)
                    {
                        return;
                    }

                    toTimeEndq = new DateTime(Math.Min(initialInterval.From.Ticks, firstQuoteTime.Value.Ticks), DateTimeKind.Utc);
                    toTimeC = new DateTime(Math.Min(initialInterval.From.Ticks, firstLastTime.Value.Ticks), DateTimeKind.Utc);
                }

                cancellationTokenSource = new CancellationTokenSource();

                var metadata = Symbol.HistoryMetadata;
                IList<IHistoryItem> quoteHistory = null;
                IList<IHistoryItem> lastHistory = null;

                // Only history types that the symbol's metadata allows for tick aggregation are
                // requested; a type that is not allowed stays null.
                if (metadata.AllowedHistoryTypesHistoryAggregationTick.Contains(HistoryType.BidAsk))
                {
                    quoteHistory = RequestHistory(HistoryType.BidAsk, toTimeEndq);
                }

                if (metadata.AllowedHistoryTypesHistoryAggregationTick.Contains(HistoryType.Last))
                {
                    lastHistory = RequestHistory(HistoryType.Last, toTimeC);
                }

                // The constructor's first argument is the bid/ask history and its second is the
                // trade history. quoteHistory holds bid/ask and lastHistory holds trades, so the
                // order here matches. Missing history types become empty lists.
                var domHistory = new 너.BidAskHistoryHolder(quoteHistory ?? new List<IHistoryItem>(), lastHistory ?? new List<IHistoryItem>(), default);
                var history = domProcessor.AggregateHistory(domHistory);

                if (history == null || !history.Any())
                {
                    return;
                }

                loadedHistoryCount = history.Count;

                InsertRange(0, history);

                OnHistoryLoaded();
            }
            catch (Exception e)
            {
                // Errors are logged instead of escaping the background task. The finally block
                // still clears the loading and force flags.
                Core.Instance.Loggers.Log(e);
            }
            finally
            {
                IsHistoryLoadingNow = false;
                isForceReload = false;
            }
        }

        /// <summary>
        /// Builds a tick request for one history type from HistoryFromTime to toTime and copies the
        /// result into a list. A null result from GetHistory gives null.
        /// </summary>
        private IList<IHistoryItem> RequestHistory(HistoryType historyType, DateTime toTime)
        {
            var historyRequestParameters = new HistoryRequestParameters
            {
                Symbol = Symbol,
                Aggregation = new HistoryAggregationTick(historyType),
                FromTime = HistoryFromTime,
                ToTime = toTime,
                ForceReload = isForceReload
            };

            var historyItems = Symbol.GetHistory(historyRequestParameters);

            return historyItems?.ToList();
        }

        /// <summary>
        /// Rebuilds the grouped list first, because the inserted raw items change which items fall
        /// into each group.
        /// </summary>
        private void OnHistoryLoaded()
        {
            if (IsAggregated)
            {
                Aggregate(currentAggregationLevel, true);
            }

            historyLoaded?.Invoke();
        }

        /// <summary>
        /// Stops live updates, then returns at most 2000 items: the newest 1999 plus a gap item
        /// 1000 ticks after the last one, with its bid and ask but no trade. Returns null when the
        /// series is empty. The list suits Initialize, which casts each item to
        /// DomSurfaceHistoryItem.
        /// </summary>
        public List<IHistoryItem> Compress()
        {
            UnSubscribeSymbol();

            if (Count == 0)
            {
                return null;
            }

            var result = this.TakeLast(1999).ToList();

            var lastItem = (DomSurfaceHistoryItem)this.LastOrDefault();

            result.Add(new DomSurfaceHistoryItem
            {
                TicksLeft = lastItem.TicksLeft + 1000,
                Bid = lastItem.Bid,
                Ask = lastItem.Ask,
                Last = 0,
                LastSize = 0,
                Aggressor = AggressorFlag.NotSet,
                Gap = true
            });

            return result;
        }

        #endregion
    }
}
