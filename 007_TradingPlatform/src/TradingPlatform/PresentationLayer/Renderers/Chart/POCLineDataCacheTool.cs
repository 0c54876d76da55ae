/*
 * Finds the price level where the chosen volume analysis field is largest over a time range, and
 * moves the line's handle to that price; the runner-up level is kept as a secondary value.
 * ReloadData shifts the range by the session offset and starts a volume analysis task. The task's
 * events then drive RecacheValues: a state change recalculates at once, while item updates only
 * set NeedRecacheValues for TickAsync to handle. RecacheValues gives results only after the task
 * is completed. The Settings getter and setter move Field, Range, label and POC2 options to and
 * from the settings UI.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    using global::TradingPlatform.BusinessLayer;
    using global::TradingPlatform.BusinessLayer.Chart;
    using global::TradingPlatform.BusinessLayer.Utils;
    using global::TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.Utils;
    using System;
    using System.Collections.Generic;
    using System.Drawing;
    using System.Linq;

    /// <summary>
    /// Will calculates volume chart object for specific range of data
    /// </summary>
    public partial class POCLineDataCacheTool : HorizontalLineDataCacheTool
    {
        #region Properties

        /// <inheritdoc />
        public override DrawingType Type => DrawingType.POC;

        /// <summary>
        /// Volume analysis field like quote asset volume
        /// </summary>
        public virtual VolumeAnalysisField Field { get; set; } = VolumeAnalysisField.VolumeBusiness;

        /// <summary>
        /// Time range for calculation
        /// </summary>
        public DateTimeRange Range { get; set; }

        /// <summary>
        /// POC price
        /// </summary>
        public double POCPrice { get; set; }

        /// <summary>
        /// POC value. Used for sort price levels
        /// </summary>
        public double POCValue { get; set; }

        /// <summary>
        /// Primary/Secondary POC configuration controls availability
        /// </summary>
        internal bool AllowSecondaryPOCConfiguration { get; set; }

        /// <summary>
        /// Calculate/show the second POC value
        /// </summary>
        public bool ShowPOC2 { get; set; }

        /// <summary>
        /// POC2 price
        /// </summary>
        public double POC2Price { get; set; }

        /// <summary>
        /// POC2 value. Used for sort price levels
        /// </summary>
        public double POC2Value { get; set; }

        /// <summary>
        /// POC2 line color
        /// </summary>
        public Color POC2Color
        {
            get => _POC2Color;
            set
            {
                _POC2Color = value;
                // Each of the three POC2 setters pushes its value into poc2Pen, so the pen stays
                // in step with POC2Color, POC2Width and POC2Style as long as these properties are
                // used instead of the backing fields.
                UpdatePOC2Pen();
            }
        }

        /// <summary>
        /// POC2 line width
        /// </summary>
        public int POC2Width
        {
            get => _POC2Width;
            set
            {
                // Any exception from storing the width or updating the pen is discarded, so this
                // setter never throws.
                try
                {
                    _POC2Width = value;
                    UpdatePOC2Pen();
                }
                catch { }
            }
        }

        /// <summary>
        /// POC2 line style
        /// </summary>
        public LineStyle POC2Style
        {
            get => poc2Style;
            set
            {
                // Writing the public poc2Style field directly skips this pen update; only this
                // property keeps the pen in step.
                poc2Style = value;
                UpdatePOC2Pen();
            }
        }

        /// <summary>
        /// Maximum allowed deviation from the primary POC value (only for POC2 calculation)
        /// </summary>
        public int MaximumAllowedDeviationFromPOCPercent
        {
            // The setter stores the value without clamping; only the settings editor limits it to
            // 0–100.
            get => _maximumAllowedDeviationFromPOCPercent;
            set
            {
                _maximumAllowedDeviationFromPOCPercent = value;
            }
        }

        /// <summary>
        /// Minimum deviation from the primary POC value by ticks count (only for POC2 calculation)
        /// </summary>
        public int MinimumDeviationPOCTicks
        {
            // No validation here; the integer setting built below gives it a minimum of 1 and no
            // upper bound.
            get => _minimumDeviationPOCTicks;
            set
            {
                _minimumDeviationPOCTicks = value;
            }
        }

        /// <summary>
        /// Copies colour, width and style onto the existing pen, and does nothing while poc2Pen is
        /// null. Any failure is swallowed, which can leave the pen partly updated.
        /// </summary>
        void UpdatePOC2Pen()
        {
            try
            {
                if (poc2Pen == null)
                    return;

                poc2Pen.Color = POC2Color;
                poc2Pen.Width = POC2Width;
                // The line style is applied through Utils.ProcessPen after colour and width are
                // set, so a dash pattern is set up on the pen's final width.
                Utils.ProcessPen(poc2Pen, POC2Style);
            }
            catch { }
        }

        /// <summary>
        /// Check if calculation task was initiazed (once)
        /// </summary>
        public virtual bool LoadingTaskWasInitiazed => _loadingTask != null;

        /// <summary>
        /// _loadingTask is running an operation
        /// </summary>
        public virtual bool LoadingTaskInProcess => _loadingTask != null && _loadingTask.Progress.State != VolumeAnalysisCalculationState.Completed;

        /// <summary>
        /// Parameters has changed event
        /// </summary>
        public event Action DisplayedParametersChanged;

        /// <summary>
        /// Call DisplayedParametersChanged event
        /// </summary>
        public void CallDisplayedParametersChanged() => DisplayedParametersChanged?.Invoke();

        /// <inheritdoc />
        public override bool SupportGlobalAvailability => false;

        /// <summary>
        /// Custom user label to display on the chart
        /// </summary>
        public string LineLabel { get; set; }
        /// <summary>
        /// These defaults match the editor limits: 100 is the top of the 0–100 percent range, and 1
        /// is the minimum tick distance.
        /// </summary>
        int _maximumAllowedDeviationFromPOCPercent = 100;
        int _minimumDeviationPOCTicks = 1;

        #endregion Properties

        #region Constructors

        /// <summary>
        /// Default constructor
        /// </summary>
        public POCLineDataCacheTool() : base()
        {
            // The constructor sets defaults that ReloadData and the Settings getter read later.
            // The default Range is the last hour, counted back from the current time.
            LeftRay = true;
            Range = new DateTimeRange();
            Range.SetRange(Period.HOUR1, DateTimeRangeType.BackInTime);
            // The pen must exist before POC2Style is assigned below, because UpdatePOC2Pen returns
            // early when the pen is null; that assignment then turns the yellow pen into a dashed
            // one.
            poc2Pen = new Pen(Brushes.Yellow);

            // With this flag on, the POC2 settings built in the Settings getter are visible rather
            // than hidden.
            AllowSecondaryPOCConfiguration = true;
            ShowPOC2 = false;
            POC2Style = LineStyle.Dash;

            //options for the parent class HorizontalLineDataCacheTool
            ShowLabel = true;
            // These are options of the base horizontal-line tool: the label is shown, but
            // rotation, custom text and label positioning are switched off.
            UseRotation = false;
            UseCustomText = false;
            UseLabelPosition = false;
        }

        #endregion Constructors

        #region Methods

        /// <summary>
        /// Reload data for the object (full or partial)
        /// </summary>
        /// <param name="sessionsContainer">session_with_symbol_account instrument session container</param>
        /// <param name="forceReload">force reloading (if full is false)</param>
        public virtual void ReloadData(ISessionsContainer sessionsContainer, bool reload, bool forceReload, TradingPlatform.BusinessLayer.TimeZone timeZone)
        {
            // The old task's handlers are detached before it is aborted and disposed, so its later
            // events cannot trigger recalculation on this tool. This happens even when the symbol
            // check below fails, which leaves no task at all.
            if (_loadingTask != null)
            {
                _loadingTask.Result.ItemUpdated -= Result_ItemUpdated;
                _loadingTask.Progress.StateChanged -= Progress_StateChanged;
                _loadingTask.Progress.AbortLoading();
                _loadingTask.Dispose();
                _loadingTask = null;
            }

            //parameters validation
            if (Symbol == null || Symbol.State != BusinessObjectState.Fine)
                return;

            var timeFrom = Range.From;
            // One tick is taken off the end, so the requested interval stops just before Range.To.
            var timeTo = Range.To.AddTicks(-1);

            // The session offset is in ticks and falls back to 0 when no sessions container is
            // given, leaving the range unshifted.
            var switchDayTime = sessionsContainer?.GetSessionOffset(timeZone, useLocalSessionTimings: false) ?? 0L;

            var nowUTC = Core.Instance.TimeUtils.DateTimeUtcNow;
            var todayBeginningUTC = new DateTime(nowUTC.Year, nowUTC.Month, nowUTC.Day, 0, 0, 0, DateTimeKind.Utc);
            var todayEndUTC = todayBeginningUTC.AddDays(1);

            // Both bounds are moved by the same offset, so the length of the range is kept.
            timeFrom = timeFrom.AddTicks(switchDayTime);
            timeTo = timeTo.AddTicks(switchDayTime);

            // A negative offset means the trading day starts before UTC midnight. Once the current
            // UTC time reaches todayEnd plus that offset, the next trading day has begun and the
            // range moves one day forward. Example: with an offset of −2 h at 22:30 UTC, the limit
            // is 22:00, so both bounds are shifted by a day.
            if (switchDayTime < 0)
            {
                var utcNow = Core.Instance.TimeUtils.DateTimeUtcNow;
                if (!(utcNow < todayEndUTC.AddTicks(switchDayTime)))
                {
                    timeFrom = timeFrom.AddDays(1);
                    timeTo = timeTo.AddDays(1);
                }
            }

            // CalculatePriceLevels must be true, because RecacheValues reads only
            // Result.PriceLevels. The task is stored before handlers are attached, so both
            // handlers always see the current task.
            _loadingTask = Core.Instance.VolumeAnalysis.CalculateProfile(new VolumeAnalysisCalculationRequest()
            {
                Symbol = Symbol,
                From = timeFrom,
                To = timeTo,
                DeltaCalculationType = Symbol.GetDeltaCalculationTypeForVolumeAnalysis(),
                CalculatePriceLevels = true,
                SessionsContainer = sessionsContainer
            });
            _loadingTask.Result.ItemUpdated += Result_ItemUpdated;
            _loadingTask.Progress.StateChanged += Progress_StateChanged;
        }

        /// <summary>
        /// State changes trigger recalculation straight away. RecacheValues ignores every state
        /// except Completed, so only the final transition changes anything.
        /// </summary>
        private void Progress_StateChanged(object sender, VolumeAnalysisTaskEventArgs e)
        {
            RecacheValues();
        }

        /// <summary>
        /// Item updates may arrive often, so they only set a flag; the work is done later in
        /// TickAsync.
        /// </summary>
        private void Result_ItemUpdated(object sender, VolumeAnalysisDataEventArgs e)
        {
            NeedRecacheValues = true;
        }

        /// <inheritdoc />
        public override void Dispose()
        {
            // The running task is aborted and disposed before the base class is disposed, and the
            // field is cleared so the loading-state properties report no task.
            if (_loadingTask != null)
            {
                _loadingTask.Progress?.AbortLoading();
                _loadingTask.Dispose();
                _loadingTask = null;
            }
            base.Dispose();
        }

        /// <summary>
        /// Cache some values after the calculation is done
        /// </summary>
        public void RecacheValues()
        {
            // Results are read only from a completed task. Before that, POCPrice, POC2Price and
            // the handle keep their previous values.
            if (_loadingTask != null
                && _loadingTask.Progress != null
                && _loadingTask.Progress.State == VolumeAnalysisCalculationState.Completed)
            {
                // MinValue acts as a "not yet found" marker. With no price levels, both values
                // stay MinValue, the prices stay unchanged, and the handle is set again to the old
                // POCPrice.
                var poc1Value = double.MinValue;
                var poc2Value = double.MinValue;

                //find POC and POC2
                foreach (var kvp in _loadingTask.Result.PriceLevels)
                {
                    // A single pass keeps the top two values. A new maximum pushes the old one
                    // down to second place; otherwise the item may replace the second. Example:
                    // for 5, 8, 3, 7 the steps are POC 5, then POC 8 with POC2 5, then 3 is
                    // skipped, then POC2 becomes 7.
                    var itemValue = kvp.Value.GetValue(this.Field);
                    if (itemValue > poc1Value)
                    {
                        // On the first item both values are still MinValue, so nothing is moved
                        // down, and POC2Price is not taken from the stale POCPrice.
                        if (poc2Value < poc1Value)
                        {
                            poc2Value = poc1Value;
                            POC2Price = POCPrice;
                        }
                        poc1Value = itemValue;
                        POCPrice = kvp.Key;
                    }
                    else if (itemValue > poc2Value)
                    {
                        // An item equal to the current maximum fails the test above and lands
                        // here, so a tie makes that level the second POC.
                        poc2Value = itemValue;
                        POC2Price = kvp.Key;
                    }
                }

                //set POC value
                POCValue = poc1Value;
                //move handle
                Points[0][1] = POCPrice;

                //set POC2 value
                POC2Value = poc2Value;
            }
        }

        /// <summary>
        /// This is meant to be called periodically. The flag is cleared before recalculating, so
        /// updates that arrive during RecacheValues set it again for the next call.
        /// </summary>
        public virtual void TickAsync()
        {
            if (NeedRecacheValues)
            {
                NeedRecacheValues = false;
                RecacheValues();
            }
        }

        /// <inheritdoc/>
        public override IList<SettingItem> Settings
        {
            get
            {
                // The base tool's settings come first, and the POC-specific items are added to
                // that list.
                var settings = base.Settings;

                settings.Add(new SettingItemString(nameof(LineLabel), LineLabel)
                {
                    Text = loc._("Label"),
                    SortIndex = 30
                });

                // The font editor is hidden; the label's font is not configurable for this tool.
                var fontSetting = settings.GetItemByName("Font");
                if (fontSetting != null)
                {
                    fontSetting.VisibilityMode = VisibilityMode.Hidden;
                }

                // The candidate fields are filtered through the symbol's volume type, and
                // Unspecified is used when no symbol is set.
                var availableFields = VolumeProfileUtils.GetLocalizedItems(knownVolumeAnalysisFields, Symbol == null ? SymbolVolumeType.Unspecified : Symbol.VolumeType);
                // The selected value is carried as the field's integer value. The setter casts it
                // back through int to VolumeAnalysisField.
                settings.Add(new SettingItemSelectorLocalized(nameof(Field), new SelectItem("", (int)Field), availableFields)
                {
                    Text = loc._("Calculate POC using"),
                    SortIndex = -5
                });

                GetTimeRanges().Select(kvp => new SelectItem(kvp.Key, kvp.Value)).ToList();

                // Range is sent as a hidden item, so it still goes through the Settings setter
                // without being shown.
                settings.Add(new SettingItemRangeSelector(nameof(Range), this.Range)
                {
                    VisibilityMode = VisibilityMode.Hidden //switch to VisibilityMode.Visible if need
                });

                //update some background settings
                var enabledSetting = settings.GetItemByName("Enabled");
                if (enabledSetting != null)
                {
                    enabledSetting.VisibilityMode = VisibilityMode.Hidden;
                }
                var noteFrameSetting = settings.GetItemByName("IsNoteFrame");
                if (noteFrameSetting != null)
                {
                    noteFrameSetting.VisibilityMode = VisibilityMode.Hidden;
                }

                // All POC2 items share this separator group, so they are grouped together in the
                // editor.
                var primaryPOCSep = new SettingItemSeparatorGroup("", 0);

                // This relation is attached to the POC2 line and distance items and links them to
                // ShowPOC2 being true.
                var poc2Relation = new SettingItemRelationVisibility(nameof(ShowPOC2), true);

                settings.Add(new SettingItemBoolean(nameof(ShowPOC2), ShowPOC2)
                {
                    Text = loc._("POC2"),
                    SortIndex = 100,
                    SeparatorGroup = primaryPOCSep,
                    VisibilityMode = AllowSecondaryPOCConfiguration ? VisibilityMode.Visible : VisibilityMode.Hidden
                });
                // Colour, style and width go out as one LineOptions value under the POC2Color
                // name, and the setter reads all three back from that entry.
                settings.Add(new SettingItemLineOptions(nameof(POC2Color), new LineOptions
                {
                    Color = POC2Color,
                    LineStyle = POC2Style,
                    Width = POC2Width,
                    WithCheckBox = false
                }, 30)
                {
                    Text = loc._("Line"),
                    Relation = poc2Relation,
                    SortIndex = 110,
                    SeparatorGroup = primaryPOCSep,
                    VisibilityMode = AllowSecondaryPOCConfiguration ? VisibilityMode.Visible : VisibilityMode.Hidden
                });
                // The editor limits this to 0–100, matching the percent meaning of the value.
                settings.Add(new SettingItemInteger(nameof(MaximumAllowedDeviationFromPOCPercent), MaximumAllowedDeviationFromPOCPercent)
                {
                    Text = loc._("Max allowed distance from POC1, %"),
                    Minimum = 0,
                    Maximum = 100,
                    Relation = poc2Relation,
                    SortIndex = 120,
                    SeparatorGroup = primaryPOCSep,
                    VisibilityMode = AllowSecondaryPOCConfiguration ? VisibilityMode.Visible : VisibilityMode.Hidden
                });
                settings.Add(new SettingItemInteger(nameof(MinimumDeviationPOCTicks), MinimumDeviationPOCTicks)
                {
                    Text = loc._("Min distance from POC1, ticks"),
                    Minimum = 1,
                    Relation = poc2Relation,
                    SortIndex = 130,
                    SeparatorGroup = primaryPOCSep,
                    VisibilityMode = AllowSecondaryPOCConfiguration ? VisibilityMode.Visible : VisibilityMode.Hidden
                });

                return settings;
            }
            set
            {
                // The base settings are applied first. Each entry below is applied only if it is
                // present, so a partial list leaves the other values untouched.
                base.Settings = value;

                var settingsDict = new SettingsHolder(value);

                //fields
                if (settingsDict.TryGetValue(nameof(Field), out var setting))
                {
                    VolumeAnalysisField newValue = (VolumeAnalysisField)(int)((SelectItem)setting.Value).Value;
                    Field = newValue;

                    // A new Field is applied by rescanning the completed task's price levels,
                    // without a reload. The event is raised even if the task is not yet completed.
                    RecacheValues();
                    DisplayedParametersChanged?.Invoke();
                }

                //range
                if (settingsDict.TryGetValue(nameof(Range), out var dateSetting))
                {
                    if (dateSetting.Value is DateTimeRange dtRange)
                    {
                        // Only the stored range changes here; the new range takes effect on the
                        // next ReloadData call.
                        Range = dtRange;
                    }
                }

                //secondary values
                if (settingsDict.TryGetValue(nameof(ShowPOC2), out var showPOC2Setting))
                {
                    ShowPOC2 = (bool)showPOC2Setting.Value;
                }
                if (settingsDict.TryGetValue(nameof(POC2Color), out showPOC2Setting))
                {
                    var lineOptions = (LineOptions)showPOC2Setting.Value;
                    // Each of the three assignments runs UpdatePOC2Pen, so the pen is updated
                    // three times and ends with all three values.
                    POC2Color = lineOptions.Color;
                    POC2Style = lineOptions.LineStyle;
                    POC2Width = lineOptions.Width;
                }
                if (settingsDict.TryGetValue(nameof(MaximumAllowedDeviationFromPOCPercent), out showPOC2Setting))
                {
                    MaximumAllowedDeviationFromPOCPercent = (int)showPOC2Setting.Value;
                }
                if (settingsDict.TryGetValue(nameof(MinimumDeviationPOCTicks), out showPOC2Setting))
                {
                    MinimumDeviationPOCTicks = (int)showPOC2Setting.Value;
                }

                //hide the editing button. This is required for a drawing, but is not required for study (=indicator)
                if (Availability == DrawingAvailability.All)
                    Availability = DrawingAvailability.ForAllUsers;
                
                // The label is read back after the availability adjustment; a missing entry keeps
                // the current label.
                if (settingsDict.TryGetValue(nameof(LineLabel), out var labelSetting))
                {
                    LineLabel = (string)labelSetting.Value;
                }
            }
        }

        /// <inheritdoc/>
        public override void ThemeChanged(bool applyToTable)
        {
            base.ThemeChanged(applyToTable);
            // After the base theme handling, the POC2 colour is always replaced with the selected
            // theme's warning colour, which also updates the pen.
            POC2Color = Plugins.Application.Instance.Themes.SelectedTheme.WarningColor;
        }

        #region Static

        /// <summary>
        /// Builds a fresh dictionary of preset ranges at each call, with keys marked through
        /// loc.key.
        /// </summary>
        internal static Dictionary<string, DateTimeRange> GetTimeRanges()
        {
            var yesterday = new DateTimeRange(Period.WEEK1, DateTimeRangeType.CurrentTime);
            // Each of these two ranges spans seven days and ends where the previous one begins.
            // The range named yesterday is itself built from Period.WEEK1 with CurrentTime.
            var dayBeforeYesterdayRange = new DateTimeRange(yesterday.From.AddDays(-7), yesterday.From);
            var lastWeek = new DateTimeRange(dayBeforeYesterdayRange.From.AddDays(-7), dayBeforeYesterdayRange.From);

            return new Dictionary<string, DateTimeRange>
            {

                { loc.key("15 минут"), new DateTimeRange(Period.MIN15, DateTimeRangeType.BackInTime)},
                { loc.key("30 минут"), new DateTimeRange(Period.MIN30, DateTimeRangeType.BackInTime)},
                { loc.key("1 час"), new DateTimeRange(Period.HOUR1, DateTimeRangeType.BackInTime)},
                { loc.key("1 день"), new DateTimeRange(Period.DAY1, DateTimeRangeType.CurrentTime)},
                { loc.key("За сегодня"), new DateTimeRange(Period.DAY1, Period.DAY1, DateTimeRangeType.CurrentTime)},
                { loc.key("Вчера"), yesterday },
                { loc.key("Позавчера"), dayBeforeYesterdayRange },
                { loc.key("Прошлая неделя"), lastWeek },
                { loc.key("Последние 7 дней"), new DateTimeRange(Period.WEEK1, DateTimeRangeType.BackInTime)},
                { loc.key("Последний месяц"), new DateTimeRange(Period.MONTH1, DateTimeRangeType.CurrentTime)},
                { loc.key("Текущий месяц"), new DateTimeRange(Period.MONTH1, DateTimeRangeType.BackInTime)},
            };
        }
        #endregion Static
        /// <summary>
        /// True only for a Margin symbol with a quarterly contract whose expiration lies strictly
        /// less than one day away from midnight UTC of the third Friday of its month. Example:
        /// expiry at 08:00 on that Friday differs by 8 h and counts.
        /// </summary>
        internal static bool IsQuarterlyFuture(Symbol symbol)
        {
            if (symbol.SymbolType == SymbolType.Margin && symbol.FutureContractType == FutureContractType.Quarterly)
            {
                var thirdFriday = GetThirdFriday(symbol.ExpirationDate);
                if (Math.Abs(symbol.ExpirationDate.Ticks - thirdFriday.Ticks) < TimeSpan.FromDays(1).Ticks)
                    return true;
            }
            return false;
        }

        /// <summary>
        /// The 15th is the earliest day a third Friday can fall on, because the third Friday always
        /// lies between the 15th and the 21st. The loop therefore steps forward at most six days.
        /// Example: if the 15th is a Tuesday, the result is the 18th. Only the year and month of
        /// the input are used.
        /// </summary>
        internal static DateTime GetThirdFriday(DateTime dateTime)
        {
            var date = new DateTime(dateTime.Year, dateTime.Month, 15, 0, 0, 0, DateTimeKind.Utc);
            while (date.DayOfWeek != DayOfWeek.Friday)
                date = date.AddDays(1);
            return date;
        }

        /// <summary>
        /// These eleven fields are the candidates passed to GetLocalizedItems when building the
        /// Field selector.
        /// </summary>
        internal readonly static List<VolumeAnalysisField> knownVolumeAnalysisFields = new List<VolumeAnalysisField> { VolumeAnalysisField.Volume, VolumeAnalysisField.Trades, VolumeAnalysisField.VolumeBuy, VolumeAnalysisField.VolumeBusiness, VolumeAnalysisField.TradesBuy, VolumeAnalysisField.TradesBusiness, VolumeAnalysisField.Delta, VolumeAnalysisField.DeltaAvg, VolumeAnalysisField.BidVolume, VolumeAnalysisField.AskVolume, VolumeAnalysisField.DeltaAskBid };
        #endregion Methods

        /// <summary>
        /// Request loading task
        /// </summary>
        private IVolumeAnalysisCalculationTask _loadingTask;
        int _POC2Width = 1;
        /// <summary>
        /// Assigning this public backing field directly bypasses UpdatePOC2Pen, so the pen keeps
        /// its old style.
        /// </summary>
        public LineStyle poc2Style;
        /// <summary>
        /// These initial values are what the settings show until a setter runs. The constructor
        /// creates the pen yellow, matching this colour, and the width of 1 matches the default pen
        /// width.
        /// </summary>
        Color _POC2Color = Color.Yellow;

        /// <summary>
        /// Pen for the POC2 line
        /// </summary>
        public Pen poc2Pen;
        /// <summary>
        /// Volume analysis dictionary is changed no need to recalculate values
        /// only in case if POC is changed
        /// </summary>
        public bool NeedRecacheValues;
    }
}
