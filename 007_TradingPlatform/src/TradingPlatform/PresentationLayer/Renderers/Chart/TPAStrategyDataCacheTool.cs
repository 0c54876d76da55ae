/*
 * Links a chart price-targets tool to one strategy object, keeping the tool's points, mode, BTC
 * percentage and a short log list in step with the strategy's settings. Either constructor sets
 * tpaStrategy and calls Init, which loads recent logs and subscribes to the strategy's log,
 * settings-changed and dispose events. Strategy settings flow into the tool through
 * SettingsChangedHandler, and tool values flow back through ApplySettings, ForceGetDefaults and
 * LoadSettingsDefault. Those three set inSettingChanging around their writes so the handler skips
 * rereading while the tool is the writer. Removal and disposal stop and delete the strategy on a
 * background task and unsubscribe from its events.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// Chart tool to display TPAStrategy.
    /// </summary>
    public partial class TPAStrategyDataCacheTool : PriceTargetsDataCacheTool
    {
        /// <summary>
        /// Tool identifier.
        /// </summary>
        public override DrawingType Type => DrawingType.TPATool;

        /// <summary>
        /// Name of strategy to execute.
        /// </summary>
        public string StrategyName { get; private set; } = "TPAStrategy";

        /// <summary>
        /// Last N logs.
        /// </summary>
        public List<LoggerEvent> Logs { get; private set; } = [];

        /// <summary>
        /// TPA Strategy object.
        /// </summary>
        public Strategy tpaStrategy { get; private set; }

        /// <summary>
        /// Time Frame
        /// </summary>
        public Period ChartPeriod { get; set; }

        /// <summary>
        /// While true, SettingsChangedHandler returns at once, so settings the tool pushes itself
        /// are not read back into the points mid-write; every writer clears it in a finally block.
        /// </summary>
        private bool inSettingChanging;

        /// <summary>
        /// Get or set execution confirmation setting.
        /// </summary>
        public bool ConfirmRun
        {
            get
            {
                // Reads the flag from the strategy's own settings, so it yields false when there
                // is no strategy; nothing is stored on the tool.
                return (bool?)(tpaStrategy as ExecutionEntity)?.Settings.GetItemByName(strConfirmRun).Value ?? false;
            }
            set
            {
                // The setter keeps no local copy: it sends a one-item list to the strategy, and
                // with no strategy the value is dropped.
                var settings = new List<SettingItem>() { new SettingItemBoolean(strConfirmRun, value, 0) };
                if (tpaStrategy is not null)
                    tpaStrategy.Settings = settings;
            }
        }

        /// <summary>
        /// Get or set stop confirmation setting.
        /// </summary>
        public bool ConfirmStop
        {
            get
            {
                // Same lookup as ConfirmRun, for the stop flag.
                return (bool?)(tpaStrategy as ExecutionEntity)?.Settings.GetItemByName(strConfirmStop).Value ?? false;
            }
            set
            {
                // Sends a one-item list to the strategy and drops the value when there is no
                // strategy.
                var settings = new List<SettingItem>() { new SettingItemBoolean(strConfirmStop, value, 0) };
                if (tpaStrategy is not null)
                    tpaStrategy.Settings = settings;
            }
        }

        /// <summary>
        /// Backing value for BTCPercentage, filled from the strategy's "BTC %" setting in
        /// SettingsChangedHandler.
        /// </summary>
        private double percBTC = 0.0;

        /// <summary>
        /// Get or set percentage of deposit to use for BTC.
        /// </summary>
        public double BTCPercentage
        {
            get
            {
                return percBTC;
            }
            set
            {
                // Exact comparison, so the event fires only on a real change; writing the same
                // value again raises nothing.
                if (percBTC != value)
                {
                    percBTC = value;
                    BTCPercentageChanged?.Invoke();
                }
            }
        }

        /// <summary>
        /// Event fired when percentage of deposit to use for BTC is changed.
        /// </summary>
        public event Action BTCPercentageChanged;

        /// <summary>
        /// Backing value for ModeValue; SettingsChangedHandler casts it to PriceTargetsMode to pick
        /// the drawing direction.
        /// </summary>
        private int modeValue = 0;

        /// <summary>
        /// Event fired when mode value is changed.
        /// </summary>
        public event Action ModeValueChanged;

        /// <summary>
        /// Get or set mode value.
        /// </summary>
        public int ModeValue
        {
            get
            {
                return modeValue;
            }
            set
            {
                // Raises ModeValueChanged only when the stored number differs.
                if (modeValue != value)
                {
                    modeValue = value;
                    ModeValueChanged?.Invoke();
                }
            }
        }

        /// <summary>
        /// Remove associated strategy when tool removed from chart.
        /// </summary>
        public bool RemoveStrategyOnToolRemoving { get; set; } = true;

        /// <summary>
        /// Get or set buttons position.
        /// </summary>
        public TPAStrategyDataCacheToolControlButtonsPosition ControlButtonsPosition { get; set; } = TPAStrategyDataCacheToolControlButtonsPosition.Top;

        /// <summary>
        /// Indicates whether new strategy or existing was added.
        /// </summary>
        public bool IsNewStrategy = true;

        /// <summary>
        /// Returns false because this chart tool can't be saved to workspace.
        /// </summary>
        public override bool IsSavingAllowed => false;

        /// <summary>
        /// Returns 2.
        /// </summary>
        public override int MinPointsCount => 2;

        /// <summary>
        /// Returns false because this chart tool can't be applied globally.
        /// </summary>
        public override bool SupportGlobalAvailability => false;

        /// <summary>
        /// Returns 2.
        /// </summary>
        public override int MaxPointsCount => 2;

        /// <summary>
        /// Initializes a new instance of the <see cref="TPAStrategyDataCacheTool"/> class.
        /// </summary>
        public TPAStrategyDataCacheTool()
            : base()
        {
            IsTemplateAllowed = false;
            LabelView = LabelViewValue.Default;
            LabelPosition = LabelPositionValue.Default;

            // Runs before tpaStrategy is assigned below.
            ConfirmRun = ConfirmStop = true;

            //copy existing strategy settings
            var strat = Core.Instance.Strategies.All.FirstOrDefault(x => x.Name == StrategyName);
            // Only when a strategy named StrategyName is registered does the tool get its own
            // strategy copy and run Init; otherwise tpaStrategy stays null, and the null checks
            // elsewhere make most operations do nothing.
            if (strat is not null)
            {
                tpaStrategy = Core.Instance.Strategies.CreateStrategy(strat);

                //Set safety configuration for new strategy
                LoadSettingsDefault();

                // Init must come after CreateStrategy, since it subscribes to events on
                // tpaStrategy and reads its logs.
                Init();
            }
        }

        /// <summary>
        /// Initialize tool with existing strategy
        /// </summary>
        /// <param name="strat">Target TPAStrategy</param>
        public TPAStrategyDataCacheTool(Strategy strat)
        {
            IsNewStrategy = false;
            // Marks both points as placed, so Dispose does not treat this tool as unfinished and
            // delete the existing strategy it wraps.
            PointsInitialized = 2;
            LabelView = LabelViewValue.Default;
            LabelPosition = LabelPositionValue.Default;
            tpaStrategy = strat;

            Init();
        }

        /// <summary>
        /// Initialize Strategy
        /// </summary>
        private void Init()
        {
            // Takes logs from a window 600 minutes either side of the current UTC time.
            var initLogs = tpaStrategy.GetLogs(Core.Instance.TimeUtils.DateTimeUtcNow.AddMinutes(-600), Core.Instance.TimeUtils.DateTimeUtcNow.AddMinutes(600));
            // Keeps the last ten in their original order: with 25 logs, reversing, taking ten and
            // reversing again leaves entries 16 to 25, oldest first.
            Logs = [.. initLogs.AsEnumerable().Reverse().Take(10).Reverse()];
            tpaStrategy.NewLog += NewLogHandler;
            // Subscribing to SettingsChanged lets later strategy edits move the chart points.
            tpaStrategy.SettingsChanged += SettingsChangedHandler;
            (tpaStrategy as ExecutionEntity).OnDispose += tpaOnDisposeHandler;

            // Pulls current strategy settings into the points and mode once, since no change event
            // has fired yet.
            UpdateSettingsFromStrategy();
        }

        /// <summary>
        /// Runs the settings handler on demand; the handler ignores its argument and always reads
        /// tpaStrategy, so the field must be set first.
        /// </summary>
        public void UpdateSettingsFromStrategy()
        {
            SettingsChangedHandler(tpaStrategy);
        }

        /// <summary>
        /// Forces the get defaults.
        /// </summary>
        public void ForceGetDefaults()
        {
            try
            {
                // Guards the write below so the handler skips rereading during it; the single
                // reread happens after the finally block.
                inSettingChanging = true;

                var settings = new List<SettingItem>();

                // Sends only the chart's current Symbol.
                settings.Add(new SettingItemSymbol(strSymbol, Symbol, 0));

                (tpaStrategy as ExecutionEntity).Settings = settings;
            }
            finally
            {
                inSettingChanging = false;
            }
            // Runs after the flag is cleared, so the points reflect whatever the strategy holds
            // once the symbol is applied.
            UpdateSettingsFromStrategy();
        }

        /// <summary>
        /// Event fired on dispose.
        /// </summary>
        public event Action OnDispose;

        /// <summary>
        /// Handles settings changed event.
        /// </summary>
        /// <param name="strategy2">Strategy.</param>
        private void SettingsChangedHandler(Strategy strategy2)
        {
            // Skipped while the tool itself is writing settings.
            if (inSettingChanging)
                return;

            if (tpaStrategy == null)
                return;

            try
            {
                //Get Settings
                var settings = (tpaStrategy as ExecutionEntity).Settings;

                //Get original settings
                var selectorSetting = (tpaStrategy as ExecutionEntity).Settings.GetItemByName("Mode") as SettingItemSelectorLocalized;
                // Mode is read from a localized selector; if it is missing, ModeValue keeps its
                // previous value, and SelectedMode is still set from it on the next line.
                if (selectorSetting is not null)
                {
                    ModeValue = (int)((SelectItem)selectorSetting.Value).Value;
                }

                SelectedMode = (PriceTargetsMode)ModeValue;

                var enterSetting = settings.GetItemByName("Enter Price") as SettingItemDouble;
                if (enterSetting is not null)
                {
                    // Both anchor points share the entry price, so the entry line is horizontal.
                    Points[0][1] = (double)enterSetting.Value;
                    Points[1][1] = (double)enterSetting.Value;
                }
                var leftSetting = settings.GetItemByName("Left") as SettingItemDouble;
                // Left is applied only when positive, so zero or a missing item leaves the left
                // time unchanged.
                if (leftSetting is not null && (double)leftSetting.Value > 0)
                {
                    Points[0][0] = (double)leftSetting.Value;
                }
                var rightSetting = settings.GetItemByName("Right") as SettingItemInteger;
                if (rightSetting is not null && (int)rightSetting.Value > 0 && ChartPeriod.Ticks > 0)
                {
                    var duration = (int)rightSetting.Value;
                    // The right edge is Left plus Right bar counts of the chart period; e.g. a
                    // 1-minute period (600,000,000 ticks) and Right = 5 puts Points[1]
                    // 3,000,000,000 ticks after Points[0]. Skipped while ChartPeriod has no
                    // length (not yet set, or a tick period).
                    Points[1][0] = Points[0][0] + ChartPeriod.Duration.Ticks * duration;
                }

                // Target 1 price goes to point 2 in Long mode and point 3 otherwise; Target 2
                // price takes the other slot.
                var target2Setting = settings.GetItemByName("Target 1 price") as SettingItemDouble;
                if (target2Setting is not null)
                {
                    Points[SelectedMode == PriceTargetsMode.Long ? 2 : 3][1] = (double)target2Setting.Value;
                }
                var target3Setting = settings.GetItemByName("Target 2 price") as SettingItemDouble;
                if (target3Setting is not null)
                {
                    Points[SelectedMode == PriceTargetsMode.Long ? 3 : 2][1] = (double)target3Setting.Value;
                }
                var BTCPercSetting = settings.GetItemByName("BTC %") as SettingItemDouble;
                if (BTCPercSetting is not null)
                {
                    // Setting BTCPercentage through the property raises BTCPercentageChanged if
                    // the value differs.
                    BTCPercentage = (double)BTCPercSetting.Value;
                }
            }
            catch { }
        }

        /// <summary>
        /// Handles new strategy log event.
        /// </summary>
        /// <param name="strategy">Strategy.</param>
        /// <param name="e">Arguments.</param>
        private void NewLogHandler(Strategy strategy, StrategyEventArgs e)
        {
            // Keeps the list capped at ten by dropping the oldest entry once an eleventh arrives.
            Logs.Add(e.LoggerEvent);
            if (Logs.Count > 10)
            {
                Logs.RemoveAt(0);
            }
        }

        /// <summary>
        /// Fired when tool is removed from chart.
        /// </summary>
        public override void OnRemoved()
        {
            // When RemoveStrategyOnToolRemoving is false, the strategy outlives the tool on the
            // chart.
            if (RemoveStrategyOnToolRemoving)
            {
                StopAndRemoveTPAStrategy();
            }

            base.OnRemoved();
        }

        /// <summary>
        /// Releases all resources used by this tool.
        /// </summary>
        public override void Dispose()
        {
            // Fewer than two placed points means the tool was never completed, so its strategy is
            // stopped and removed here even if OnRemoved was not reached.
            if (PointsInitialized < 2)
            {
                StopAndRemoveTPAStrategy();
            }
            // Unsubscribing stops the strategy from calling into this tool after disposal.
            if (tpaStrategy is not null)
            {
                tpaStrategy.NewLog -= NewLogHandler;
                tpaStrategy.SettingsChanged -= SettingsChangedHandler;
                (tpaStrategy as ExecutionEntity).OnDispose -= tpaOnDisposeHandler;
            }

            base.Dispose();
        }

        /// <summary>
        /// Apply the UI settings to TPA strategy
        /// </summary>
        public void ApplySettings(
            Symbol symbol,
            Account acc,
            double enterPrice,
            double slPrice,
            double tpPrice,
            Period period,
            double btcPercentage,
            int modeValue,
            double leftTime,
            double rightTime
        )
        {
            // With no strategy the call does nothing; any exception while building or sending the
            // list is logged, and the guard is always cleared.
            if (tpaStrategy is not null)
            {
                try
                {
                    var settings = new List<SettingItem>();

                    //New settings
                    settings = [
                        new SettingItemSymbol(strSymbol, symbol, 0),
                        new SettingItemAccount(strAccount, acc, 0),
                        new SettingItemPeriod(strTimeFrame, period, 0),
                        new SettingItemInteger("Mode", modeValue, 0),
                        new SettingItemDouble("Enter Price", enterPrice, 0)
                        ];
                    // Direction comes from the tool's current SelectedMode, not from the modeValue
                    // argument.
                    var isLong = SelectedMode == PriceTargetsMode.Long;
                    var localMin = (tpaStrategy as ExecutionEntity).Settings.GetItemByName(strLocalMin) as SettingItemDouble;
                    if (localMin is not null)
                    {
                        // The strategy's current Local Min value is taken as a percentage of
                        // enterPrice and turned into a price: entry 100 with 2 gives 98 in Long
                        // mode and 102 otherwise. Local Max below uses the same formula.
                        var localMinValue = isLong ? enterPrice - enterPrice * (double)localMin.Value / 100.0 : enterPrice + enterPrice * (double)localMin.Value / 100.0;
                        settings.Add(new SettingItemDouble("Local Min", localMinValue, 0));
                    }
                    var localMax = (tpaStrategy as ExecutionEntity).Settings.GetItemByName(strLocalMax) as SettingItemDouble;
                    if (localMax is not null)
                    {
                        var localMaxValue = isLong ? enterPrice - enterPrice * (double)localMax.Value / 100.0 : enterPrice + enterPrice * (double)localMax.Value / 100.0;
                        settings.Add(new SettingItemDouble("Local Max", localMaxValue, 0));
                    }
                    var minStop = (tpaStrategy as ExecutionEntity).Settings.GetItemByName(strMinStop) as SettingItemDouble;
                    if (minStop is not null)
                    {
                        // Min Stop moves the other way: entry 100 with 1 gives 101 in Long mode
                        // and 99 otherwise.
                        var minStopValue = isLong ? enterPrice + enterPrice * (double)minStop.Value / 100.0 : enterPrice - enterPrice * (double)minStop.Value / 100.0;
                        settings.Add(new SettingItemDouble("Min Stop", minStopValue, 0));
                    }
                    var tpRatioSetting = (tpaStrategy as ExecutionEntity).Settings.GetItemByName(strTPRatio) as SettingItemDouble;
                    if (tpRatioSetting is not null)
                    {
                        // TP ratio is a percentage of the distance from entry to take profit:
                        // entry 100, tpPrice 110 and 50 give 105 in Long mode; for a short entry
                        // 100, tpPrice 90 and 50 give 95.
                        var tpRatio = isLong ? enterPrice + (tpPrice - enterPrice) * (double)tpRatioSetting.Value / 100.0 : enterPrice - (enterPrice - tpPrice) * (double)tpRatioSetting.Value / 100.0;
                        settings.Add(new SettingItemDouble("TP ratio", tpRatio, 0));
                    }
                    // Target 1 price carries slPrice and Target 2 price carries tpPrice, matching
                    // the slots SettingsChangedHandler fills. The percentages are absolute
                    // distances from entry, rounded to two places: entry 100 with SL 95 gives 5,
                    // with TP 110 gives 10.
                    settings.AddRange([
                        new SettingItemDouble("Target 1 price", slPrice, 0),
                        new SettingItemDouble("SL %", Math.Round(100 * Math.Abs(enterPrice - slPrice) / enterPrice, 2), 0),
                        new SettingItemDouble("Target 2 price", tpPrice, 0),
                        new SettingItemDouble("Target %", Math.Round(100 * Math.Abs(tpPrice - enterPrice) / enterPrice, 2), 0),
                    ]);
                    if (rightTime > 0 && ChartPeriod.Ticks > 0)
                    {
                        // Inverse of the Right mapping used when reading settings: the span in
                        // ticks divided by one period's ticks, truncated to whole bars. A 1-minute
                        // period with a 3,000,000,000-tick span gives 5. A period with no length
                        // sends no Right.
                        var duration = (int)((rightTime - leftTime) / ChartPeriod.Duration.Ticks);
                        settings.Add(new SettingItemInteger("Right", duration, 0));
                    }
                    // Left is sent only when positive, matching the reader, which ignores
                    // non-positive values.
                    if (leftTime > 0)
                    {
                        settings.Add(new SettingItemDouble("Left", leftTime, 0));
                    }
                    // BTC % is always sent, even when zero.
                    settings.Add(new SettingItemDouble("BTC %", btcPercentage, 0));
                    //Apply settings
                    inSettingChanging = true;
                    (tpaStrategy as ExecutionEntity).Settings = settings;
                }
                catch(Exception ex)
                {
                    Core.Instance.Loggers.Log(ex);
                }
                finally
                {
                    inSettingChanging = false;
                }
            }
        }

        public void ApplyCurrentPricesToPoints()
        {
            try
            {
                // All three prices are read before any point is written, so a missing setting or
                // bad cast is logged and leaves every point unchanged.
                var enterPrice = (double)(tpaStrategy as ExecutionEntity).Settings.GetItemByName("Enter Price").Value;
                var target2Price = (double)(tpaStrategy as ExecutionEntity).Settings.GetItemByName("Target 1 price").Value;
                var target3Price = (double)(tpaStrategy as ExecutionEntity).Settings.GetItemByName("Target 2 price").Value;
                Points[0][1] = enterPrice;
                Points[1][1] = enterPrice;
                // Same Long/Short slot swap as SettingsChangedHandler.
                Points[SelectedMode == PriceTargetsMode.Long ? 2 : 3][1] = target2Price;
                Points[SelectedMode == PriceTargetsMode.Long ? 3 : 2][1] = target3Price;
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }

        /// <summary>
        /// Load default settings for this chart tool.
        /// </summary>
        private void LoadSettingsDefault()
        {
            if (tpaStrategy is not null)
            {
                try
                {
                    var settings = new List<SettingItem>();

                    // Sends a single setting that turns on the right-side label for a freshly
                    // created strategy.
                    settings.Add(new SettingItemBoolean(strShowRightLabel, true));

                    // Set before the write so the handler does not reread during it; cleared in
                    // the finally block.
                    inSettingChanging = true;
                    (tpaStrategy as ExecutionEntity).Settings = settings;
                }
                catch (Exception ex)
                {
                    Core.Instance.Loggers.Log(ex);
                }
                finally
                {
                    inSettingChanging = false;
                }
            }
        }

        /// <summary>
        /// Run TPA strategy.
        /// </summary>
        public void RunStrategy()
        {
            if (tpaStrategy is not null)
            {
                // Run goes to a thread-pool task, so the caller is not blocked, and any exception
                // it throws is not observed here.
                Task.Factory.StartNew(tpaStrategy.Run);
            }
        }

        /// <summary>
        /// Stop TPA strategy.
        /// </summary>
        public void StopStrategy()
        {
            if (tpaStrategy is not null)
            {
                // Stop also runs on a background task without waiting for it.
                Task.Factory.StartNew(tpaStrategy.Stop);
            }
        }

        /// <summary>
        /// Stops and removes TPAStrategy.
        /// </summary>
        private void StopAndRemoveTPAStrategy()
        {
            // Only a strategy whose state is not Stopped is handed to RemoveTPA; a stopped one is
            // left as it is.
            if (tpaStrategy is not null && tpaStrategy.State != StrategyState.Stopped)
            {
                Task.Factory.StartNew(RemoveTPA);
            }
        }

        /// <summary>
        /// Settings.
        /// </summary>
        public override IList<SettingItem> Settings
        {
            get
            {
                // The tool's own entries are appended to the list returned by the base class.
                var baseSettings = base.Settings;

                //add some window settings to cloned original collection
                baseSettings.Add(new SettingItemSelectorLocalized(nameof(ControlButtonsPosition), new SelectItem(" ", (int)ControlButtonsPosition), [new SelectItem(loc._("Settings|Top"), 0), new SelectItem(loc._("Settings|Bottom"), 1)], sortIndex: 87) { Text = loc._("Control buttons position") });
                // The confirm flags are read from the strategy through the properties, so with no
                // strategy both show false.
                baseSettings.Add(new SettingItemBoolean(strConfirmRun, ConfirmRun) { Text = strConfirmRunText });
                baseSettings.Add(new SettingItemBoolean(strConfirmStop, ConfirmStop) { Text = strConfirmStopText });

                return baseSettings;
            }
            set
            {
                // Each tool-specific item is applied only if present by name, so a partial list
                // leaves the other values as they are.
                var settingsDict = new SettingsHolder(value);
                if (settingsDict.TryGetValue(nameof(ControlButtonsPosition), out var buttonPosSetting))
                {
                    ControlButtonsPosition = (TPAStrategyDataCacheToolControlButtonsPosition)((SelectItem)buttonPosSetting.Value).Value;
                }
                if (settingsDict.TryGetValue(strConfirmRun, out var confirm))
                {
                    ConfirmRun = (bool)confirm.Value;
                }
                if (settingsDict.TryGetValue(strConfirmStop, out var confirmStop))
                {
                    ConfirmStop = (bool)confirmStop.Value;
                }

                // The full list, tool items included, is still passed to the base class for its
                // own settings.
                base.Settings = value;
            }
        }

        /// <summary>
        /// Event fired when tpa strategy disposed.
        /// </summary>
        /// <param name="strategy">Strategy.</param>
        private void tpaOnDisposeHandler(ExecutionEntity strategy)
        {
            // Relays the strategy's disposal to subscribers of this tool's OnDispose.
            OnDispose?.Invoke();
        }

        /// <summary>
        /// Stops and removes TPAStrategy
        /// </summary>
        private void RemoveTPA()
        {
            try
            {
                // Stop runs before deletion; any exception from either call is swallowed, so a
                // failure here gives no sign to the caller.
                tpaStrategy.Stop();
                Core.Instance.Strategies.DeleteStrategy(tpaStrategy);
            }
            catch { }
        }
    }
}
