/*
 * Draws three overlay lines on the price chart (a running point of control plus top and bottom
 * value-area bounds) from tick-level data, restarting the calculation at each session boundary
 * chosen by the session mode. OnInit builds the session containers, picks the price and size
 * fields from the symbol's history type, creates the calculator and calls Reload, which starts a
 * background task that downloads tick history in chunks, maps each tick to its chart bar and draws
 * each bar once ticks move past it. While that task runs, OnUpdate queues live ticks in
 * realTimeBuffer; after a successful load it drains the queue and then processes the new tick.
 * Both paths go through PrepareSession, which decides whether a tick counts and clears the
 * calculator when a new session range begins, and the state it keeps is reset by OnInit and
 * OnClear.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;

using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.BusinessLayer.Utils.IntervalGeneration;

using TimeZone = TradingPlatform.BusinessLayer.TimeZone;


namespace VolumeIndicators
{
    /// <summary>
    /// Dynamic VPOC indicator.
    /// </summary>
    public class DynamicVPOC : Indicator, IWatchlistIndicator, ISessionObserverIndicator
    {
        #region Const

        /// <summary>
        /// ShortName returns this text, or LOADING_STATE while the history task is running.
        /// </summary>
        private const string INDICATOR_SHOER_NAME = "Dynamic VPOC";
        private const string LOADING_STATE = "Dynamic VPOC (Loading...)";

        /// <summary>
        /// These setting names serve as the keys for the InputParameter, the extra items built in
        /// the Settings getter and the lookups in its setter, so each one must stay identical in
        /// all three places.
        /// </summary>
        private const string SESSION_TYPE_NAME_SI = "Session type";
        private const string ALL_DAY_SESSION_TYPE = "All day";
        private const string SPECIFIED_SESSION_TYPE = "Specified session";
        private const string CUSTOM_RANGE_SESSION_TYPE = "Custom range";
        /// <summary>
        /// Also used as a sentinel value of specifiedSessionContainerId meaning "use the chart's
        /// current session container". The selector item shown for it carries a null value, and the
        /// Settings setter maps null back to this text.
        /// </summary>
        private const string CHART_SESSION_CONTAINER_SELECT_ITEM = "Chart session";

        private const string SESSION_TEMPLATE_NAME_SI = "sessionsTemplate";

        private const string CUSTOM_OPEN_SESSION_NAME_SI = "Open time";
        private const string CUSTOM_CLOSE_SESSION_NAME_SI = "Close time";

        #endregion Const

        #region Enum

        public enum DynamicVpocSessionMode
        {
            AllDay,
            SpecifiedSession,
            CustomRange,
        }

        #endregion Enum

        #region Input Parameters

        /// <summary>
        /// The variants list alternates display text and enum value.
        /// </summary>
        [InputParameter(SESSION_TYPE_NAME_SI, 1, variants: new object[]
        {
            ALL_DAY_SESSION_TYPE, DynamicVpocSessionMode.AllDay,
            SPECIFIED_SESSION_TYPE, DynamicVpocSessionMode.SpecifiedSession,
            CUSTOM_RANGE_SESSION_TYPE, DynamicVpocSessionMode.CustomRange
        })]
        public DynamicVpocSessionMode SessionMode = DynamicVpocSessionMode.AllDay;

        /// <summary>
        /// Holds either the chart-session sentinel or the Id of an entry in
        /// Core.Instance.CustomSessions. It is not an input parameter and changes only through the
        /// Settings setter.
        /// </summary>
        private string specifiedSessionContainerId = CHART_SESSION_CONTAINER_SELECT_ITEM;

        /// <summary>
        /// Passed to the calculator's constructor in OnInit, so a new value is used only after the
        /// indicator is initialised again.
        /// </summary>
        [InputParameter("Width of VA", 0, minimum: 1, maximum: 100, increment: 1, decimalPlaces: 0)]
        public int VolumeAreaWidthPerc = 70;

        #endregion Input Parameters

        #region Fields

        /// <summary>
        /// Built in OnInit and returned by SessionContainer as the fallback for every mode.
        /// </summary>
        private ISessionsContainer fullDaySessionContainer;
        /// <summary>
        /// Built only when OnInit runs in CustomRange mode, using the UTC time zone.
        /// </summary>
        private ISessionsContainer customSessionContainer;
        /// <summary>
        /// Resolved from Core.Instance.CustomSessions in OnInit or the Settings setter. It is null
        /// when the chart session is selected.
        /// </summary>
        private ISessionsContainer selectedSessionContainer;

        private DateTime customRangeStartTime;
        private DateTime customRangeEndTime;

        /// <summary>
        /// Session-tracking state used only by PrepareSession: the generator walks session
        /// intervals, currentSessionRange is the interval ticks are being accumulated for, and
        /// hasActiveSessionRange tells whether that interval is live.
        /// </summary>
        private IntervalGenerator sessionIntervalGenerator;
        private Interval<DateTime> currentSessionRange;
        private bool hasActiveSessionRange;

        /// <summary>
        /// Replaced on every Reload and cancelled by Reload and OnClear, so at most one history
        /// task keeps working with a live token.
        /// </summary>
        private CancellationTokenSource cts;
        private Task loadingTickHistoryTask;
        private DynamicVpocCalculator dynamicVpocCalculator;
        /// <summary>
        /// Filled by OnUpdate while the history task runs and drained in arrival order on the first
        /// update after a successful load.
        /// </summary>
        private readonly Queue<DynamicVpocSource> realTimeBuffer;

        #endregion Fields

        #region PublicProperties

        /// <summary>
        /// Set to false when the history task starts and to true only when its loop finishes
        /// without being cancelled. Chunks that throw are logged and skipped, so it can still
        /// become true.
        /// </summary>
        public bool IsLoadedSuccessfully { get; private set; }
        public PriceType PriceType { get; private set; }
        public PriceType SizeType { get; private set; }

        /// <summary>
        /// Indicates whether history bootstrap is currently running.
        /// </summary>
        public bool IsLoading => loadingTickHistoryTask is { Status: TaskStatus.Running };

        /// <summary>
        /// Lazily defaults to today's date stamped as UTC. The setter only re-stamps the kind and
        /// does not convert the time. Only TimeOfDay is used to build the session.
        /// </summary>
        public DateTime CustomRangeStartTime
        {
            get
            {
                if (this.customRangeStartTime == default)
                {
                    this.customRangeStartTime = DateTime.SpecifyKind(DateTime.Today, DateTimeKind.Utc);
                }

                return this.customRangeStartTime;
            }
            set { this.customRangeStartTime = DateTime.SpecifyKind(value, DateTimeKind.Utc); }
        }

        /// <summary>
        /// Same lazy UTC default and kind-only setter as CustomRangeStartTime. Only its TimeOfDay
        /// becomes the session close.
        /// </summary>
        public DateTime CustomRangeEndTime
        {
            get
            {
                if (this.customRangeEndTime == default)
                {
                    this.customRangeEndTime = DateTime.SpecifyKind(DateTime.Today, DateTimeKind.Utc);
                }

                return this.customRangeEndTime;
            }
            set { this.customRangeEndTime = DateTime.SpecifyKind(value, DateTimeKind.Utc); }
        }

        /// <summary>
        /// Resolves the container for the current mode and falls back to fullDaySessionContainer
        /// whenever the preferred one is null. For example, SpecifiedSession with the sentinel id
        /// on a chart that has no CurrentChart also yields the full-day container.
        /// </summary>
        private ISessionsContainer SessionContainer
        {
            get
            {
                switch (SessionMode)
                {
                    case DynamicVpocSessionMode.SpecifiedSession:
                        if (specifiedSessionContainerId == CHART_SESSION_CONTAINER_SELECT_ITEM)
                        {
                            return this.CurrentChart?.CurrentSessionContainer ?? fullDaySessionContainer;
                        }

                        return selectedSessionContainer ?? fullDaySessionContainer;
                    case DynamicVpocSessionMode.CustomRange:
                        return customSessionContainer ?? fullDaySessionContainer;
                    case DynamicVpocSessionMode.AllDay:
                    default:
                        return fullDaySessionContainer;
                }
            }
        }

        /// <summary>
        /// Indicator name displayed in UI.
        /// </summary>
        public override string ShortName
        {
            get { return !this.IsLoading ? INDICATOR_SHOER_NAME : LOADING_STATE; }
        }

        /// <inheritdoc />
        ISessionsContainer ISessionObserverIndicator.SessionContainer => SessionContainer;

        public int MinHistoryDepths => 1;

        public void VolumeAnalysisData_Loaded()
        {
        }

        public bool IsRequirePriceLevelsCalculation => true;

        #endregion PublicProperties

        #region Constructor

        /// <summary>
        /// The order of the series fixes their indexes (0 Top VA, 1 Dynamic POC, 2 Bottom VA),
        /// which DrawIndicator relies on.
        /// </summary>
        public DynamicVPOC()
            : base()
        {
            this.Name = INDICATOR_SHOER_NAME;
            this.IsUpdateTypesSupported = false;

            this.AddLineSeries("Top VA", System.Drawing.Color.DodgerBlue, 1, TradingPlatform.BusinessLayer.LineStyle.Dash);
            this.AddLineSeries("Dynamic POC", System.Drawing.Color.Orange, 1, TradingPlatform.BusinessLayer.LineStyle.Solid);
            this.AddLineSeries("Bottom VA", System.Drawing.Color.DodgerBlue, 1, TradingPlatform.BusinessLayer.LineStyle.Dash);

            this.realTimeBuffer = new Queue<DynamicVpocSource>();

            this.SeparateWindow = false;
        }

        #endregion Constructor

        #region Methods

        /// <summary>
        /// Containers and the calculator must exist before Reload is called, because the history
        /// task reads SessionContainer and pushes into the calculator.
        /// </summary>
        protected override void OnInit()
        {
            this.CustomRangeStartTime = DateTime.SpecifyKind(this.CustomRangeStartTime, DateTimeKind.Utc);
            this.CustomRangeEndTime = DateTime.SpecifyKind(this.CustomRangeEndTime, DateTimeKind.Utc);

            TimeZone chartTimeZone = this.GetTimeZone();
            TimeZone utcTimeZone = this.GetUtcTimeZone();

            // One session from 00:00:00 to 23:59:59 in the chart time zone, active on every day of
            // the week.
            this.fullDaySessionContainer = new CustomSessionsContainer("FullDaySession", chartTimeZone, new[]
            {
                CreateCustomSession(TimeSpan.Zero, new TimeSpan(23, 59, 59), chartTimeZone.TimeZoneInfo)
            }, null);

            if (SessionMode == DynamicVpocSessionMode.CustomRange)
            {
                // Only the times of day are used. For example, a start of 14:30 and an end of
                // 21:00 give a daily 14:30–21:00 UTC session whatever dates were stored.
                this.customSessionContainer = new CustomSessionsContainer("CustomRangeSession", utcTimeZone, new[]
                {
                    this.CreateCustomSession(this.CustomRangeStartTime.TimeOfDay, this.CustomRangeEndTime.TimeOfDay, utcTimeZone.TimeZoneInfo)
                }, null);
            }
            else if (SessionMode == DynamicVpocSessionMode.SpecifiedSession)
            {
                if (!string.IsNullOrEmpty(specifiedSessionContainerId) && specifiedSessionContainerId != CHART_SESSION_CONTAINER_SELECT_ITEM)
                {
                    // Looks up the chosen template by its Id.
                    selectedSessionContainer = Core.Instance.CustomSessions[specifiedSessionContainerId];
                }
            }

            // Clearing the tracking state makes the first tick processed after initialisation
            // start a fresh session range.
            this.sessionIntervalGenerator = null;
            this.currentSessionRange = default;
            this.hasActiveSessionRange = false;

            // Bid history uses bid price and size, Ask uses ask price and size, and any other type
            // uses last price and volume.
            var (priceType, sizeType) = this.ConvertToPriceType(this.Symbol.HistoryType);

            this.PriceType = priceType;
            this.SizeType = sizeType;

            this.dynamicVpocCalculator = new DynamicVpocCalculator(this.VolumeAreaWidthPerc);

            this.Reload();
        }

        protected override void OnUpdate(UpdateArgs args)
        {
            // Historical bars are skipped because history is rebuilt from ticks by the Reload
            // task.
            if (args.Reason == UpdateReason.HistoricalBar)
                return;

            var (price, size) = this.GetRealTimeData(this.PriceType, this.SizeType);

            // ChartIndex is set to Count, which DrawIndicator turns into shift -1 and then clamps
            // to 0, the newest bar. Time comes from Time() rather than from a tick timestamp.
            var source = new DynamicVpocSource
            {
                Price = price,
                Volume = size,
                ChartIndex = this.Count,
                Time = this.Time().Ticks,
            };

            // IsLoading is true only while the task status is Running. A tick that arrives when
            // the task is neither running nor loaded successfully is neither processed nor queued.
            if (this.IsLoading)
            {
                this.realTimeBuffer.Enqueue(source);
                return;
            }

            if (this.IsLoadedSuccessfully)
            {
                // Buffered ticks are replayed first so the calculator receives everything in
                // arrival order before the current tick.
                while (this.realTimeBuffer.Count > 0)
                {
                    this.CalculateIndicator(this.realTimeBuffer.Dequeue());
                }

                this.CalculateIndicator(source);
            }
        }

        protected override void OnClear()
        {
            base.OnClear();

            // Cancelling stops the history task at its next token check. The calculator and
            // session state are then reset so nothing from the old data carries over.
            this.cts?.Cancel();

            this.dynamicVpocCalculator?.Clear();

            this.sessionIntervalGenerator = null;
            this.currentSessionRange = default;
            this.hasActiveSessionRange = false;
        }

        public override IList<SettingItem> Settings
        {
            get
            {
                // Extends the base settings with a session-template selector and open and close
                // time pickers at sort positions 3 to 5, all placed in the same separator group as
                // the first base item.
                IList<SettingItem> settings = base.Settings;
                SettingItemSeparatorGroup group = settings.FirstOrDefault()?.SeparatorGroup;

                var typeItems = new List<SelectItem>
                {
                    new SelectItem(ALL_DAY_SESSION_TYPE, DynamicVpocSessionMode.AllDay),
                    new SelectItem(SPECIFIED_SESSION_TYPE, DynamicVpocSessionMode.SpecifiedSession),
                    new SelectItem(CUSTOM_RANGE_SESSION_TYPE, DynamicVpocSessionMode.CustomRange),
                };

                var selectedTypeItem = typeItems.FirstOrDefault(i => Equals(i.Value, this.SessionMode));

                if (selectedTypeItem is null)
                {
                    selectedTypeItem = typeItems[0];
                }

                // The chart-session item has a null value. specifiedSessionContainerId holds the
                // sentinel text instead, which never equals null, so the chart-session case falls
                // through to containerItems[0]. That is the same item, and an Id no longer found
                // in CustomSessions also ends up there.
                var emptyItem = new SelectItem(CHART_SESSION_CONTAINER_SELECT_ITEM, null);
                var containerItems = new List<SelectItem> { emptyItem };
                containerItems.AddRange(Core.Instance.CustomSessions.Select(s => new SelectItem(s.Name, s.Id)));

                SelectItem selectedContainerItem = containerItems.FirstOrDefault(i => Equals(i.Value, this.specifiedSessionContainerId)) ?? containerItems[0];

                settings.Add(new SettingItemSelectorLocalized(SESSION_TEMPLATE_NAME_SI, selectedContainerItem, containerItems, 3)
                {
                    Text = loc._("Sessions template"),
                    SeparatorGroup = group,
                    Relation = new SettingItemRelationVisibility(SESSION_TYPE_NAME_SI, new[] { new SelectItem("", (int)DynamicVpocSessionMode.SpecifiedSession) }),
                });

                settings.Add(new SettingItemDateTime(CUSTOM_OPEN_SESSION_NAME_SI, this.CustomRangeStartTime, 4)
                {
                    Text = loc._(CUSTOM_OPEN_SESSION_NAME_SI),
                    ValueChangingBehavior = SettingItemValueChangingBehavior.OnLostFocus,
                    Format = DatePickerFormat.LongTime,
                    SeparatorGroup = group,
                    Relation = new SettingItemRelationVisibility(SESSION_TYPE_NAME_SI, new[] { new SelectItem("", (int)DynamicVpocSessionMode.CustomRange) }),
                });

                settings.Add(new SettingItemDateTime(CUSTOM_CLOSE_SESSION_NAME_SI, this.CustomRangeEndTime, 5)
                {
                    Text = loc._(CUSTOM_CLOSE_SESSION_NAME_SI),
                    ValueChangingBehavior = SettingItemValueChangingBehavior.OnLostFocus,
                    Format = DatePickerFormat.LongTime,
                    SeparatorGroup = group,
                    Relation = new SettingItemRelationVisibility(SESSION_TYPE_NAME_SI, new[] { new SelectItem("", (int)DynamicVpocSessionMode.CustomRange) }),
                });

                return settings;
            }
            set
            {
                // The base setter runs first. Each field below is updated whenever its value
                // differs, but Refresh is requested only when at least one difference came from
                // user input, so values applied for other reasons update the fields without a
                // refresh.
                var settings = new SettingsHolder(value);
                base.Settings = value;

                bool reloadData = false;

                if (settings.TryGetValue(SESSION_TYPE_NAME_SI, out SettingItem item))
                {
                    // Expects the item's value to be a SelectItem holding a
                    // DynamicVpocSessionMode.
                    var mode = (DynamicVpocSessionMode)(item.Value as SelectItem)!.Value;
                    if (this.SessionMode != mode)
                    {
                        this.SessionMode = mode;
                        reloadData |= item.ValueChangingReason == SettingItemValueChangingReason.UserInput;
                    }
                }

                if (settings.TryGetValue(SESSION_TEMPLATE_NAME_SI, out item))
                {
                    // A null value from the chart-session item is mapped back to the sentinel.
                    var containerId = item.GetValue<string>() ?? CHART_SESSION_CONTAINER_SELECT_ITEM;
                    if (containerId != this.specifiedSessionContainerId)
                    {
                        this.specifiedSessionContainerId = containerId;
                        if (containerId == CHART_SESSION_CONTAINER_SELECT_ITEM)
                        {
                            this.selectedSessionContainer = null;
                        }
                        else
                        {
                            this.selectedSessionContainer = Core.Instance.CustomSessions[specifiedSessionContainerId];
                        }

                        reloadData |= item.ValueChangingReason == SettingItemValueChangingReason.UserInput;
                    }
                }

                if (settings.TryGetValue(CUSTOM_OPEN_SESSION_NAME_SI, out item))
                {
                    DateTime open = item.GetValue<DateTime>();
                    // Only the time of day is compared. The same 09:30 on a different date counts
                    // as no change.
                    if (this.CustomRangeStartTime.TimeOfDay != open.TimeOfDay)
                    {
                        // The ticks are kept as they are and only stamped as UTC.
                        this.CustomRangeStartTime = new DateTime(open.Ticks, DateTimeKind.Utc);
                        reloadData |= item.ValueChangingReason == SettingItemValueChangingReason.UserInput;
                    }
                }

                if (settings.TryGetValue(CUSTOM_CLOSE_SESSION_NAME_SI, out item))
                {
                    DateTime close = item.GetValue<DateTime>();
                    if (this.CustomRangeEndTime.TimeOfDay != close.TimeOfDay)
                    {
                        this.CustomRangeEndTime = new DateTime(close.Ticks, DateTimeKind.Utc);
                        reloadData |= item.ValueChangingReason == SettingItemValueChangingReason.UserInput;
                    }
                }

                if (reloadData)
                {
                    this.Refresh();
                }
            }
        }

        #endregion Methods

        #region Utils

        /// <summary>
        /// Cancels any running history task before creating a new token. With no historical bars it
        /// returns after that without starting a task.
        /// </summary>
        private void Reload(bool isForceReload = false)
        {
            this.cts?.Cancel();
            this.cts = new CancellationTokenSource();
            CancellationToken token = this.cts.Token;

            if (this.HistoricalData.Count == 0)
                return;

            var aggregation = new HistoryAggregationTick(this.Symbol.HistoryType);
            TimeZone calculationTimeZone = this.GetCalculationTimeZone();

            DateTime oldestTime = this.HistoricalData[0, SeekOriginHistory.Begin].TimeLeft;
            DateTime reloadFromTime = oldestTime;

            // In AllDay mode, loading starts at chart-zone midnight of the oldest bar's day,
            // converted back to UTC. For example, an oldest bar at 02:15 chart time starts loading
            // at 00:00 chart time that day, so the first visible session is complete.
            if (this.SessionMode == DynamicVpocSessionMode.AllDay)
            {
                TimeZone chartTimeZone = this.GetTimeZone();
                DateTime chartTime = TimeUtils.ConvertFromUTCToTimeZone(oldestTime, chartTimeZone);
                reloadFromTime = TimeUtils.ConvertFromTimeZoneToUTC(chartTime.Date, chartTimeZone);
            }
            else
            {
                // In the other modes, loading starts at the session interval the generator reports
                // for the oldest bar's time. If that interval is empty, loading starts at the
                // oldest bar itself.
                var sessionContainer = this.SessionContainer;
                if (sessionContainer is not null)
                {
                    var intervalGenerator = new IntervalGenerator(oldestTime, Period.DAY1, sessionContainer, calculationTimeZone);
                    Interval<DateTime> currentInterval = intervalGenerator.Current;
                    if (!currentInterval.IsEmpty)
                    {
                        reloadFromTime = currentInterval.From;
                    }
                }
            }

            // The span from the start time to now is cut into chunks of the symbol's download step
            // for tick aggregation, and the chunks are fetched one by one.
            var intervalsToDownload = new Interval<DateTime>(reloadFromTime, TimeUtils.DateTimeUtcNow)
                .Split(this.Symbol.GetHistoryDownloadingStep(aggregation))
                .ToArray();

            this.loadingTickHistoryTask = Task.Factory.StartNew(() =>
            {
                this.IsLoadedSuccessfully = false;
                this.dynamicVpocCalculator?.Clear();

                // Polls until the indicator has processed every historical bar, so bar indexes
                // used below line up with Count. There is no timeout.
                while (this.Count != this.HistoricalData.Count)
                {
                    Thread.Sleep(100);
                }

                IHistoryItem item;

                for (int i = 0; i < intervalsToDownload.Length; i++)
                {
                    // Stops when cancelled or when the symbol is gone, leaving
                    // IsLoadedSuccessfully false.
                    if (token.IsCancellationRequested || this.Symbol == null)
                        return;

                    try
                    {
                        HistoricalData historicalData = this.Symbol.GetHistory(new HistoryRequestParameters
                        {
                            Symbol = this.Symbol,
                            FromTime = intervalsToDownload[i].From,
                            ToTime = intervalsToDownload[i].To,
                            Aggregation = aggregation,
                            CancellationToken = token,
                            ForceReload = isForceReload,
                        });

                        if (token.IsCancellationRequested)
                            return;

                        if (historicalData.Count == 0)
                            continue;

                        item = historicalData[0, SeekOriginHistory.Begin];

                        // Finds the first chart bar whose right edge is at or after the chunk's
                        // first tick. liveTicks is that bar's right edge.
                        int historicalDataIndex = this.GetHistoricalDataIndex(0, item.TicksLeft);

                        long liveTicks = this.HistoricalData[historicalDataIndex, SeekOriginHistory.Begin].TicksRight;

                        for (int index = 0; index < historicalData.Count; index++)
                        {
                            // Cancellation is checked only every 1000 ticks to keep the inner loop
                            // cheap.
                            if (index % 1000 == 0 && token.IsCancellationRequested)
                                return;

                            item = historicalData[index, SeekOriginHistory.Begin];

                            // A tick past the current bar's right edge closes that bar: the value
                            // area is recalculated, the bar is drawn, and the scan moves forward
                            // to the bar containing the tick. For example, with a bar ending at T,
                            // a tick at T+1 draws that bar and selects the next bar whose right
                            // edge is at least T+1.
                            if (item.TicksLeft > liveTicks)
                            {
                                if (this.HistoricalData == null)
                                    return;

                                this.dynamicVpocCalculator.RecalculateVolumeArea();
                                this.DrawIndicator(historicalDataIndex);

                                historicalDataIndex = this.GetHistoricalDataIndex(historicalDataIndex, item.TicksLeft);

                                liveTicks = this.HistoricalData[historicalDataIndex, SeekOriginHistory.Begin].TicksRight;
                            }

                            // Ticks outside the session are dropped but still move the bar pointer
                            // above.
                            if (!this.PrepareSession(item.TicksLeft))
                                continue;

                            // A zero volume is counted as 1, so every tick adds weight to its
                            // price.
                            double volume = item[this.SizeType];
                            if (volume == 0)
                                volume = 1;

                            // This path passes true to Push and calls RecalculateVolumeArea itself
                            // before each draw. The live path in CalculateIndicator passes false.
                            this.dynamicVpocCalculator.Push(new DynamicVpocSource
                            {
                                Price = item[this.PriceType],
                                Volume = volume,
                                ChartIndex = historicalDataIndex,
                                Time = item.TicksLeft,
                            }, true);
                        }

                        // Draws the last bar reached by this chunk, then releases the downloaded
                        // data.
                        this.DrawIndicator(historicalDataIndex);
                        historicalData.Dispose();
                    }
                    catch (Exception ex)
                    {
                        Loggers.Log(ex, "Dynamic VPOC: reload");
                    }
                }

                this.IsLoadedSuccessfully = true;
            }, token);
        }

        /// <summary>
        /// Returns whether the tick at ticks (UTC) should be accumulated, and clears the calculator
        /// whenever accumulation moves to a different session range.
        /// </summary>
        private bool PrepareSession(long ticks)
        {
            var time = new DateTime(ticks, DateTimeKind.Utc);
            ISessionsContainer container = this.SessionContainer;

            // Outside AllDay mode, a tick outside the container ends the active session once by
            // clearing the calculator and tracking state. Further out-of-session ticks just return
            // false.
            if (this.SessionMode != DynamicVpocSessionMode.AllDay && (container is null || !container.ContainsDate(time)))
            {
                if (this.hasActiveSessionRange)
                {
                    this.dynamicVpocCalculator.Clear();
                    this.sessionIntervalGenerator = null;
                    this.currentSessionRange = default;
                    this.hasActiveSessionRange = false;
                }

                return false;
            }

            // A null container reaches this point only in AllDay mode, and the tick is then
            // accepted without any session tracking.
            if (container is null)
                return true;

            // The first accepted tick creates the generator at its own time and starts a fresh
            // accumulation. An empty interval rejects the tick and leaves the generator set.
            if (this.sessionIntervalGenerator is null)
            {
                this.sessionIntervalGenerator = new IntervalGenerator(time, Period.DAY1, container, this.GetCalculationTimeZone());
                this.currentSessionRange = this.sessionIntervalGenerator.Current;

                if (this.currentSessionRange.IsEmpty)
                    return false;

                this.dynamicVpocCalculator.Clear();
                this.hasActiveSessionRange = true;

                return true;
            }

            // A tick beyond the current range advances the generator. An empty next range resets
            // everything. A range with different bounds, or no active range, clears the calculator
            // so each session is calculated on its own.
            if (!this.currentSessionRange.Contains(time))
            {
                this.sessionIntervalGenerator.MoveUntil(time);
                Interval<DateTime> nextRange = this.sessionIntervalGenerator.Current;

                if (nextRange.IsEmpty)
                {
                    this.dynamicVpocCalculator.Clear();
                    this.sessionIntervalGenerator = null;
                    this.currentSessionRange = default;
                    this.hasActiveSessionRange = false;

                    return false;
                }

                if (!this.hasActiveSessionRange || nextRange.From != this.currentSessionRange.From || nextRange.To != this.currentSessionRange.To)
                {
                    this.dynamicVpocCalculator.Clear();
                }

                this.currentSessionRange = nextRange;
                this.hasActiveSessionRange = true;
            }


            return true;
        }

        /// <summary>
        /// Live path: the tick is session-filtered, pushed and drawn on its bar. Any exception is
        /// swallowed so an update never throws.
        /// </summary>
        private void CalculateIndicator(DynamicVpocSource element)
        {
            try
            {
                if (!this.PrepareSession(element.Time))
                    return;

                // Nothing is pushed before the indicator has any bars to draw on.
                if (this.Count == 0)
                    return;

                this.dynamicVpocCalculator.Push(element, false);
                this.DrawIndicator(element.ChartIndex);
            }
            catch
            {
            }
        }

        /// <summary>
        /// Converts an index counted from the oldest bar into the offset from the newest bar that
        /// SetValue expects. For example, Count 500 and index 497 give shift 2, and indexes at or
        /// past the newest bar clamp to 0.
        /// </summary>
        public void DrawIndicator(int index)
        {
            int indexShift = this.Count - index - 1;
            if (indexShift < 0)
                indexShift = 0;

            // A value of 0 is taken to mean no value yet, and that line is left unset for the bar.
            if (this.dynamicVpocCalculator.POC != 0)
            {
                this.SetValue(this.dynamicVpocCalculator.POC, 1, indexShift);
            }

            if (this.dynamicVpocCalculator.TopArea != 0)
            {
                this.SetValue(this.dynamicVpocCalculator.TopArea, 0, indexShift);
            }

            if (this.dynamicVpocCalculator.BottomArea != 0)
            {
                this.SetValue(this.dynamicVpocCalculator.BottomArea, 2, indexShift);
            }
        }

        private (PriceType, PriceType) ConvertToPriceType(HistoryType type)
        {
            switch (type)
            {
                case HistoryType.Bid:
                    return (PriceType.Bid, PriceType.BidSize);
                case HistoryType.Ask:
                    return (PriceType.Ask, PriceType.AskSize);
                default:
                    return (PriceType.Last, PriceType.Volume);
            }
        }

        private (double, double) GetRealTimeData(PriceType priceType, PriceType sizeType)
        {
            // Starts from last price and last size and replaces each with bid or ask data when the
            // chosen types require it.
            double price = this.Symbol.Last;
            double size = this.Symbol.LastSize;

            if (priceType == PriceType.Bid)
                price = this.Symbol.Bid;
            else if (priceType == PriceType.Ask)
                price = this.Symbol.Ask;

            if (sizeType == PriceType.BidSize)
                size = this.Symbol.BidSize;
            else if (sizeType == PriceType.AskSize)
                size = this.Symbol.AskSize;

            // Zero or NaN sizes become 1, matching the history path's zero-volume rule.
            if (size == 0 || double.IsNaN(size))
                size = 1;

            return (price, size);
        }

        /// <summary>
        /// Scans forward from fromIndex for the first bar whose right edge is at or after
        /// itemTicks. If every bar ends earlier, it returns fromIndex unchanged, so such ticks stay
        /// on the bar already in use.
        /// </summary>
        private int GetHistoricalDataIndex(int fromIndex, long itemTicks)
        {
            for (int i = fromIndex; i < this.HistoricalData.Count; i++)
            {
                if (this.HistoricalData[i, SeekOriginHistory.Begin].TicksRight >= itemTicks)
                    return i;
            }

            return fromIndex;
        }

        private TimeZone GetTimeZone()
        {
            // Uses the chart's time zone when the indicator is on a chart and the platform's
            // selected time zone otherwise.
            return this.CurrentChart?.CurrentTimeZone ?? Core.Instance.TimeUtils.SelectedTimeZone;
        }

        private TimeZone GetUtcTimeZone()
        {
            return new TimeZone(default(TimeZoneType), TimeZoneInfo.Utc);
        }

        /// <summary>
        /// CustomRange works in UTC to match the UTC custom-range container. The other modes use
        /// the chart time zone that the full-day container uses.
        /// </summary>
        private TimeZone GetCalculationTimeZone()
        {
            if (this.SessionMode == DynamicVpocSessionMode.CustomRange)
                return this.GetUtcTimeZone();

            return this.GetTimeZone();
        }

        private CustomSession CreateCustomSession(TimeSpan open, TimeSpan close, TimeZoneInfo info)
        {
            // The session is active on all seven days, so the container repeats the same open and
            // close offsets every day.
            var session = new CustomSession
            {
                OpenOffset = open,
                CloseOffset = close,
                IsActive = true,
                Name = "Main",
                Days = Enum.GetValues(typeof(DayOfWeek)).Cast<DayOfWeek>().ToArray(),
                Type = SessionType.Main,
            };

            // Open and close times are recalculated for the given time zone before the session is
            // placed in a container.
            session.RecalculateOpenCloseTime(info);
            return session;
        }

        #endregion
    }
}
