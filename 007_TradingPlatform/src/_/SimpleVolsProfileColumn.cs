/*
 * Shows volume profiles in a scalper column. Settings, the context menu and menu clicks set the
 * time range, session source, profile count and value field, and each change posts a reload
 * request. TickAsync, called repeatedly, moves the range forward, fires a debounced delayed update
 * and runs the pending request through LoadProfiles. LoadProfiles aborts the old calculations and
 * starts one volume analysis task per profile, each one period earlier than the last. Draw paints
 * nothing until every task has finished, then splits the column width evenly and renders the
 * profiles oldest first, left to right.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile;
using TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.Utils;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Renderers;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Model;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer;

namespace 냤
{
    partial class SimpleVolsProfileColumn : 냤냒, 너.IVolumeAnalysisRanges
    {
        public override string ColumnId { get => g.qf.납낽(); }
        /// <summary>
        /// Showing or hiding the column also enables or disables the main footprint content, and
        /// TickAsync skips all loading while the column is hidden.
        /// </summary>
        public override bool Visible
        {
            get => base.Visible;
            set
            {
                this.mainContentSettings.Enabled = value;
                base.Visible = value;
            }
        }

        /// <summary>
        /// A single footprint is reused by every profile in Draw; only its Rectangle changes from
        /// one profile to the next.
        /// </summary>
        private readonly VolumeProfileFootprint footprint;
        /// <summary>
        /// The main content shows the field given in the constructor or picked in the menu; the
        /// delta content starts disabled and nothing in this class enables it.
        /// </summary>
        private readonly VolumeProfileContentSettings mainContentSettings;
        private readonly VolumeProfileContentSettings deltaContentSettings;
        private readonly ScalperPointsCoverter pointsConverter;
        private readonly VolumeProfileRenderer renderer;
        /// <summary>
        /// Quiet time that must pass after the last ScheduleDelayedUpdate call before TickAsync
        /// runs the delayed load.
        /// </summary>
        private readonly TimeSpan delayedUpdateInterval = TimeSpan.FromSeconds(1);
        private DateTimeRange range;
        private bool showOnlyCurrentSession;
        private int profilesCount;
        private int uniqueId;
        /// <summary>
        /// Holds the pending reload kind; RequestReload only raises it, and TickAsync runs it and
        /// resets it to None.
        /// </summary>
        private 너.ReloadType reloadRequest;
        /// <summary>
        /// True when the last request that was not None was Update or Local; this picks the kind of
        /// the delayed load.
        /// </summary>
        private bool isPartialUpdate;
        /// <summary>
        /// Start time of the last Update load; it stays default until one runs, and Local ignores
        /// it while it is default.
        /// </summary>
        private DateTime lastUpdateStart;
        private ISessionsContainer innerSessionContainer;
        private bool delayedUpdatePending;
        private DateTime delayedUpdateRequestTime;

        /// <summary>
        /// Pairs the time window of one profile with the task that computes it; the task is null
        /// between ClearIntervals and the CalculateProfile call.
        /// </summary>
        private class ProfileInterval
        {
            private Interval<DateTime> interval;
            private IVolumeAnalysisCalculationTask volumeInfoTask;

            public Interval<DateTime> Interval
            {
                get => interval;
                set => interval = value;
            }

            public IVolumeAnalysisCalculationTask VolumeInfoTask
            {
                get => volumeInfoTask;
                set => volumeInfoTask = value;
            }
        }

        /// <summary>
        /// Profiles from the last load, sorted by start time at the end of LoadProfiles, so index 0
        /// is the oldest.
        /// </summary>
        private readonly List<ProfileInterval> intervals = new();

        /// <summary>
        /// Typed view of 낒날넎; null when 낒날넎 is not a DOMDataModelBase.
        /// </summary>
        private DOMDataModelBase DataModel => this.낒날넎 as DOMDataModelBase;

        internal DateTimeRange Range
        {
            get => this.range;
            private set
            {
                // Assigning a range with the same From and To is ignored, so repeated settings or
                // tick checks don't restart the calculations; any other value, null included,
                // requests a Full reload.
                if (this.range != null && value != null && this.range.From == value.From && this.range.To == value.To)
                    return;

                range = value;
                RequestReload(너.ReloadType.Full);
            }
        }

        internal bool ShowOnlyCurrentSession
        {
            get => this.showOnlyCurrentSession;
            private set => showOnlyCurrentSession = value;
        }

        internal int UniqueID
        {
            get => this.uniqueId;
            set => uniqueId = value;
        }

        private 너.ReloadType ReloadRequest
        {
            get => this.reloadRequest;
            // Setting the value that LoadProfiles ignores leaves isPartialUpdate alone, so a
            // delayed update fired after the pending load still knows whether the last real
            // request was Update or Local.
            set
            {
                this.reloadRequest = value;
                if (value != 너.ReloadType.None)
                    this.isPartialUpdate = value == 너.ReloadType.Update || value == 너.ReloadType.Local;
            }
        }

        /// <summary>
        /// True while any profile task is still processing; intervals with a null task or a task in
        /// any other state don't count.
        /// </summary>
        public override bool IsLoading => this.intervals.Any(x => x.VolumeInfoTask != null && x.VolumeInfoTask.Progress.State == VolumeAnalysisCalculationState.Processing);

        internal ISessionsContainer InnerSessionContainer
        {
            get => this.innerSessionContainer;
            private set
            {
                // Reference comparison: picking the same container again causes no reload, and a
                // different one requests a Global reload, which sets ForceReload on the
                // calculations.
                if (this.innerSessionContainer == value)
                    return;

                this.innerSessionContainer = value;
                this.RequestReload(너.ReloadType.Global);
            }
        }

        public SimpleVolsProfileColumn(ScalperGeneralSettings gs, DOMDataModelBase dataModel, VolumeAnalysisField volumeAnalysisField, TradingPlatform.PresentationLayer.Plugins.IModifierKeys mk)
            : base(gs, dataModel, mk)
        {
            // The footprint asks GetColorsForPrice about each price, so the profile reuses the
            // column's cell colors.
            this.footprint = new VolumeProfileFootprint()
            {
                AllowGeneralContentSettings = false,
                GetSpecificForPriceColor = this.GetColorsForPrice
            };
            this.mainContentSettings = new VolumeProfileContentSettings(1)
            {
                Enabled = true,
                AllowCustomColoringManager = false,
                AllowTotal = false,
                AllowUseScalingFont = false,
                AllowMisc = false,
                ApplyColoringFiltersForAbbreviateValues = false,
                Field = volumeAnalysisField,
                VisualizationMode = TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.Utils.VolumeProfileVisualizationMode.Cluster,
                VisualizationFillType = TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.Utils.VolumeProfileVisualizationFillType.Gradient,
                ShowValueArea = false
            };
            this.footprint.ContentSettings.Add(this.mainContentSettings);


            this.deltaContentSettings = new VolumeProfileContentSettings(2)
            {
                Enabled = false,
                AllowCustomColoringManager = false,
                AllowTotal = false,
                AllowUseScalingFont = false,
                AllowMisc = false,
                ApplyColoringFiltersForAbbreviateValues = false,
                Field = VolumeAnalysisField.VolumeDelta,
                VisualizationMode = TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.Utils.VolumeProfileVisualizationMode.Cluster,
                VisualizationFillType = TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.Utils.VolumeProfileVisualizationFillType.Gradient,
                ShowValueArea = false
            };
            this.footprint.ContentSettings.Add(this.deltaContentSettings);

            this.pointsConverter = new ScalperPointsCoverter(dataModel);
            this.renderer = new VolumeProfileRenderer();

            AllowCustomizeForeColor = false;
            AllowManageVisibility = true;
            IsSupportedValueVisualisationSettings = false;
            ContentAligment = NativeAlignment.Center;
            // The default is a one-day Forward range; no reload is requested here, because the
            // backing field is set directly and ReloadRequest starts at None.
            this.range = new DateTimeRange(Period.DAY1, DateTimeRangeType.Forward);
            ReloadRequest = 너.ReloadType.None;
            ShowOnlyCurrentSession = default;
            // One profile until the settings raise it; the setting allows 1 to 10.
            profilesCount = 1;

            IsSupportedHighlightingBestAsk = true;
            IsSupportedHighlightingBestBid = true;
            IsSupportedHighlightingSpread = true;
            IsSupportedHighlightingLastTrade = false;
            EnabledTotal = false;
            AllowTotalFiltration = true;
        }

        public override void Draw(System.Drawing.Graphics gr)
        {
            // Draws only once every interval's task has finished; while any task is missing or
            // still running, the column stays blank instead of showing a partial set.
            if (this.낒날넎 == null || this.낒날넎.Symbol == null || !Visible || this.intervals.Count == 0 || this.intervals.Any(a => a.VolumeInfoTask == null || a.VolumeInfoTask.Progress.State != VolumeAnalysisCalculationState.Finished))
                return;


            // Integer split of the width minus a one-pixel left margin; for example, a width of
            // 301 with 3 profiles gives 100 pixels each, at X+1, X+101 and X+201.
            var width = (Rectangle.Width - 1) / this.intervals.Count;
            var rect = Rectangle;
            rect.X += 1;
            rect.Width = width;

            foreach (var volumeProfileInterval in this.intervals)
            {
                // Each profile is rendered by its own request, holding one parameter set built
                // from its task's result, with the shared footprint moved to this profile's slot.
                var @params = new List<VolumeProfileParameters>();
                var param = new VolumeProfileParameters(volumeProfileInterval.VolumeInfoTask.Result);
                @params.Add(param);
                this.footprint.Rectangle = rect;
                param.ProfileFootprints.Add(this.footprint);

                var request = new VolumeProfileRendererData(@params.ToArray(), this.낒날넎.Symbol, Rectangle, this.pointsConverter)
                {
                    FixedPriceRectangeHeight = this.낒날넎.Tick_HeightPixel
                };
                this.renderer.DrawVolumeProfile(request, gr);

                rect.X += width;
            }
        }

        public override void OnThemeChanged()
        {
            base.OnThemeChanged();
            // The footprint keeps its own theme colors, so it must be refreshed along with the
            // base column.
            this.footprint.OnThemeChanged();
        }

        /// <summary>
        /// Returns Color.Empty for both colors when there are no items or no item has exactly this
        /// price; matching uses ==, so a price that differs only by rounding finds nothing. The
        /// coloring brushes are expected to be SolidBrush instances.
        /// </summary>
        private LevelColors GetColorsForPrice(double price)
        {
            var defaultForeColor = System.Drawing.Color.Empty;
            var defaultBackColor = System.Drawing.Color.Empty;

            if (this.낒날넎?.Items.Count > 0)
            {
                var item = this.낒날넎.Items.FirstOrDefault(x => x.Price == price);
                if (item != null)
                {
                    var coloring = base.낒(item);
                    if (coloring.FontBrush != null)
                        defaultForeColor = ((System.Drawing.SolidBrush)coloring.FontBrush).Color;

                    if (coloring.CellBrush != null)
                        defaultBackColor = ((System.Drawing.SolidBrush)coloring.CellBrush).Color;
                }
            }

            return new(defaultForeColor, defaultBackColor);
        }

        /// <summary>
        /// Debounce: each call restarts the one-second wait, so calls at 0 s and 0.6 s lead to a
        /// single load on the first tick at or after 1.6 s. The load itself runs in TickAsync, not
        /// here.
        /// </summary>
        internal void ScheduleDelayedUpdate()
        {
            this.delayedUpdatePending = true;
            this.delayedUpdateRequestTime = Core.Instance.TimeUtils.DateTimeUtcNow;
        }

        public override void Localize()
        {
            base.Localize();

            DefaultHeaderText = g.qf.납낽();
        }

        public override IList<SettingItem> Settings
        {
            get
            {
                // The keys built here must match the lookups in the setter below; the visibility
                // key carries UniqueID, so each column keeps its own entry.
                var settings = base.Settings;

                // General
                settings.Add(new SettingItemBooleanSwitcher(g.qf.낭냼() + this.UniqueID, Visible)
                {
                    Text = loc._(g.qf.냻(), levels: g.qf.남낵()),
                    SortIndex = 0
                });
                // The value is applied only when the drop-down closes, and a changed count
                // triggers a Global reload in the setter.
                settings.Add(new SettingItemInteger(g.qf.남났(), profilesCount)
                {
                    Text = loc._(g.qf.냘낳(), levels: g.qf.남낵()),
                    Minimum = 1,
                    Maximum = 10,
                    ValueChangingBehavior = SettingItemValueChangingBehavior.OnlyWhenDropDownIsClosing,
                    SortIndex = 10,
                });

                var separatorGroup = new SettingItemSeparatorGroup(string.Empty, 200);
                // The choices are the preset ranges plus one item whose value spans MinValue to
                // MaxValue. While ShowOnlyCurrentSession is on, the selector shows that item as
                // current; otherwise it shows the actual Range.
                var ranges = 너.IVolumeAnalysisRanges.낿().Select(x => new SelectItem(x.Key, x.Value)).ToList();
                ranges.Add(new SelectItem(loc._(g.qf.남낡(), levels: g.qf.남낵()), new DateTimeRange(DateTime.MinValue, DateTime.MaxValue)));
                settings.Add(new SettingItemSelectorLocalized(g.qf.남낲(), new SelectItem(g.qf.냐(), (this.ShowOnlyCurrentSession ? new DateTimeRange(DateTime.MinValue, DateTime.MaxValue) : this.Range)), ranges)
                {
                    Text = loc._(g.qf.낒낝(), levels: g.qf.남낵()),
                    SortIndex = 60,
                    ValueChangingBehavior = SettingItemValueChangingBehavior.OnlyWhenDropDownIsClosing,
                    SeparatorGroup = separatorGroup
                });
                // A second entry, keyed by the same g.qf call used for the selector's text,
                // carries Range itself; the setter reads it only when the selector supplied no
                // DateTimeRange.
                settings.Add(new SettingItemRangeSelector(g.qf.낒낝(), this.Range)
                {
                    VisibilityMode = VisibilityMode.SeparateAndHideChildItems,
                });

                // The first entry, with a null value, stands for no custom session. It is also the
                // fallback when the current container is not a CustomSessionsContainer or its Id
                // is not listed.
                var sessions = new List<SelectItem>()
                {
                    new SelectItem(g.qf.남낕(), default(string))
                };
                sessions.AddRange(Core.Instance.CustomSessions.Select(x => new SelectItem(x.Name, x.Id)));
                var sessionId = (this.InnerSessionContainer as CustomSessionsContainer)?.Id;
                var selectedSession = sessions.FirstOrDefault(a => object.Equals(a.Value, sessionId)) ?? sessions.First();
                settings.Add(new SettingItemSelectorLocalized(g.qf.남낢(), selectedSession, sessions)
                {
                    Text = loc._(g.qf.날(), levels: g.qf.남낵()),
                    ValueChangingBehavior = SettingItemValueChangingBehavior.OnlyWhenDropDownIsClosing,
                    SeparatorGroup = separatorGroup,
                    SortIndex = 80
                });

                // Visuals
                var visualSettings = this.footprint.GetSettings(300);
                // Finds the first group in the footprint's settings and, if it holds the item
                // named by g.qf.냶낦(), makes that item show separately with its children hidden.
                var visualGroup = visualSettings.FirstOrDefault(a => a is SettingItemGroup) as SettingItemGroup;
                if ((visualGroup?.Value as IList<SettingItem>)?.TryGetItemByName(g.qf.냶낦(), out var item) == true)
                    item.VisibilityMode = VisibilityMode.SeparateAndHideChildItems;
                settings.Add(new SettingItemGroup(g.qf.남낶(), visualSettings));

                return settings;
            }
            set
            {
                // Base settings are applied first, then each known key is read; a key that is
                // absent leaves its current state untouched.
                base.Settings = value;
                var settings = new SettingsHolder(value);

                if (settings.TryGetValue(g.qf.낭냼() + this.UniqueID, out var updatedVisibleSettingItem))
                    Visible = (bool)updatedVisibleSettingItem.Value;

                if (settings.TryGetValue(g.qf.남났(), out var updatedCountSettingItem))
                {
                    var updatedCountValue = (int)updatedCountSettingItem.Value;
                    if (this.profilesCount != updatedCountValue)
                    {
                        this.profilesCount = updatedCountValue;
                        ReloadRequest = 너.ReloadType.Global;
                    }
                }

                // The selector takes priority: the range selector entry is read only when the
                // selector supplied no DateTimeRange.
                var rangeApplied = false;
                if (settings.TryGetValue(g.qf.남낲(), out var updatedSettingItem))
                {
                    if (((updatedSettingItem.Value as SelectItem)?.Value as DateTimeRange) is DateTimeRange edtr)
                    {
                        // A Custom range type switches to current-session mode and takes its range
                        // from 너.IVolumeAnalysisRanges.낿(DataModel); any other type is used as a
                        // fixed range. The Range setter then requests a Full reload if From or To
                        // changed.
                        if (edtr.RangeType == DateTimeRangeType.Custom)
                        {
                            this.ShowOnlyCurrentSession = true;
                            this.Range = 너.IVolumeAnalysisRanges.낿(DataModel);
                        }
                        else
                        {
                            this.ShowOnlyCurrentSession = false;
                            this.Range = edtr;
                        }
                        rangeApplied = true;
                    }
                }

                if (!rangeApplied && settings.TryGetValue(g.qf.낒낝(), out updatedSettingItem))
                {
                    if (updatedSettingItem.Value is DateTimeRange window)
                    {
                        if (window.RangeType == DateTimeRangeType.Custom)
                        {
                            this.ShowOnlyCurrentSession = true;
                            this.Range = 너.IVolumeAnalysisRanges.낿(DataModel);
                        }
                        else
                        {
                            this.ShowOnlyCurrentSession = false;
                            this.Range = window;
                        }
                    }
                }

                // An unknown or null id finds nothing, so InnerSessionContainer becomes null and
                // loads fall back to DataModel.SessionsContainer.
                if (settings.TryGetValue(g.qf.남낢(), out updatedSettingItem))
                {
                    var selectedSessionId = (updatedSettingItem.Value as SelectItem)?.Value;
                    this.InnerSessionContainer = Core.Instance.CustomSessions.FirstOrDefault(x => object.Equals(x.Id, selectedSessionId)) as ISessionsContainer;
                }

                // Visual settings go straight to the footprint; no reload is requested here.
                if (settings.TryGetValue(g.qf.남낶(), out updatedSettingItem))
                {
                    if (updatedSettingItem is SettingItemGroup group)
                        this.footprint.Settings = (IList<SettingItem>)group.Value;
                }
            }
        }

        public override IEnumerable<TradingPlatform.PresentationLayer.Plugins.NativeMenuItem> 냭()
        {
            // Starts from the base items, or from an empty list when the base returns null, then
            // appends this column's submenus.
            var items = base.냭()?.ToList() ?? new List<TradingPlatform.PresentationLayer.Plugins.NativeMenuItem>();
            items.Add(new TradingPlatform.PresentationLayer.Plugins.NativeMenuSeparator());
            var valueTypeItem = new TradingPlatform.PresentationLayer.Plugins.NativeMenuItem()
            {
                Text = loc._(g.qf.낭냐(), levels: g.qf.남낵()),
                Items = new()
            };

            // One checkable entry per value type; picking one changes the main field and calls
            // Localize, without requesting a reload.
            foreach (var valueType in VolumeProfileUtils.VolumeAnalysisResultItemFieldTypes(false, false, true, false))
                valueTypeItem.Items.Add(new()
                {
                    Text = VolumeProfileUtils.GetLocalized(valueType, 낒날넎?.Symbol?.VolumeType ?? default),
                    IsCheckable = true,
                    Checked = mainContentSettings.Field == valueType,
                    Action = x =>
                    {
                        this.mainContentSettings.Field = valueType;
                        this.Localize();
                    },
                });
            items.Add(valueTypeItem);

            var rangeTypeItem = new TradingPlatform.PresentationLayer.Plugins.NativeMenuItem()
            {
                Text = loc._(g.qf.낒낝(), levels: g.qf.남낵()),
                Items = new()
            };
            // A preset range shows as checked only while current-session mode is off; choosing one
            // leaves that mode and reloads through the Range setter.
            foreach (var range in 너.IVolumeAnalysisRanges.낿())
                rangeTypeItem.Items.Add(new()
                {
                    Text = loc._(range.Key, levels: g.qf.남낵()),
                    IsCheckable = true,
                    Checked = this.Range == range.Value && !this.ShowOnlyCurrentSession,
                    Action = x =>
                    {
                        this.ShowOnlyCurrentSession = false;
                        this.Range = range.Value;
                    },
                });
            rangeTypeItem.Items.Add(new TradingPlatform.PresentationLayer.Plugins.NativeMenuSeparator());
            rangeTypeItem.Items.Add(new()
            {
                Text = loc._(g.qf.남낡(), levels: g.qf.남낵()),
                IsCheckable = true,
                Checked = this.ShowOnlyCurrentSession,
                Action = OnCurrentSessionMenuItemClick,
            });
            items.Add(rangeTypeItem);

            // OnReloadAllMenuItemClick leads to a Global request, OnReloadMenuItemClick to Full
            // and OnUpdateMenuItemClick to Update; all of them go through RequestReload and run on
            // the next TickAsync.
            items.Add(new TradingPlatform.PresentationLayer.Plugins.NativeMenuItem()
            {
                Text = loc._(g.qf.남낾(), levels: g.qf.남낵()),
                Action = OnReloadAllMenuItemClick
            });
            items.Add(new TradingPlatform.PresentationLayer.Plugins.NativeMenuItem()
            {
                Text = loc._(g.qf.냕냌(), levels: g.qf.남낵()),
                Action = OnReloadMenuItemClick
            });
            items.Add(new TradingPlatform.PresentationLayer.Plugins.NativeMenuItem()
            {
                Text = loc._(g.qf.남낓(), levels: g.qf.남낵()),
                Action = OnUpdateMenuItemClick
            });

            return items;
        }

        public override void Dispose()
        {
            // Aborts and disposes the calculation tasks before the content settings are disposed.
            this.ClearIntervals();
            this.mainContentSettings.Dispose();
            this.deltaContentSettings.Dispose();
            base.Dispose();
        }

        public override void TickAsync()
        {
            base.TickAsync();

            // oldFrom is taken before Update so the shift of the range start can be measured; it
            // is default when there is no range.
            var oldFrom = Range?.From ?? default;
            Range?.Update();
            var rangeChanged = false;
            // A start that moved by more than one minute requests a Full reload once the new start
            // has been reached; a 5-minute shift reloads and a 30-second shift doesn't. Otherwise,
            // current-session mode follows the session returned by
            // 너.IVolumeAnalysisRanges.낿(DataModel).
            if (Visible && Range != null && Core.Instance.TimeUtils.DateTimeUtcNow >= Range.From && Math.Abs((Range.From - oldFrom).TotalMinutes) > 1)
            {
                Range.Update();
                this.RequestReload(너.ReloadType.Full);
                rangeChanged = true;
            }
            else if (ShowOnlyCurrentSession)
            {
                var currentsession = 너.IVolumeAnalysisRanges.낿(DataModel);
                // Assigning through Range reloads only if From or To actually differ.
                if (currentsession != null && currentsession != Range)
                {
                    this.Range = currentsession;
                    rangeChanged = true;
                }

            }

            // The delayed load waits in any tick where the range changed; the pending flag stays
            // set, so it runs on a later tick.
            if (!rangeChanged && Visible && this.delayedUpdatePending && ((Core.Instance.TimeUtils.DateTimeUtcNow.Ticks - this.delayedUpdateRequestTime.Ticks) >= this.delayedUpdateInterval.Ticks))
            {
                this.delayedUpdatePending = false;
                // The kind of the last real request picks the delayed load: Local after a partial
                // request, otherwise Update.
                var reloadRequest = this.isPartialUpdate ? 너.ReloadType.Local : 너.ReloadType.Update;
                this.LoadProfiles(reloadRequest);
            }

            // The pending request runs after any delayed load, and LoadProfiles clears the
            // intervals first, so it replaces what the delayed load started. A hidden column keeps
            // its request until it becomes visible.
            if (Visible && this.ReloadRequest != 너.ReloadType.None)
            {
                this.LoadProfiles(this.ReloadRequest);
                this.ReloadRequest = 너.ReloadType.None;
            }
        }

        public void ReloadAll()
        {
            this.RequestReload(너.ReloadType.Global);
        }

        /// <summary>
        /// Update recomputes only from the current time onward (see LoadProfiles), Reload
        /// recomputes the whole window, and ReloadAll also sets ForceReload.
        /// </summary>
        public void Update()
        {
            this.RequestReload(너.ReloadType.Update);
        }

        public void Reload()
        {
            this.RequestReload(너.ReloadType.Full);
        }

        private void LoadProfiles(너.ReloadType request = 너.ReloadType.Full)
        {
            if (request == 너.ReloadType.None)
                return;

            // Old tasks are cleared even when the method returns early below, so an unmet
            // precondition leaves the column empty.
            this.ClearIntervals();
            this.Range?.Update();
            if (this.range == null)
                return;

            var currStart = this.range.From;
            // To is treated as exclusive: one tick is removed, so a day from 00:00 to the next
            // 00:00 ends at 23:59:59.9999999.
            var currEnd = this.range.To.AddTicks(-1);
            if (!ShowOnlyCurrentSession)
            {
                // The session offset applies only to fixed ranges whose period is tick-based or at
                // least one day; shorter periods and current-session mode use the range as given.
                if (this.range.Period.BasePeriod == BasePeriod.Tick || this.range.Period.Ticks >= TimeSpan.FromDays(1).Ticks)
                {
                    //Offset
                    var now = Core.Instance.TimeUtils.DateTimeUtcNow;
                    var currentTimeSession = new DateTime(now.Year, now.Month, now.Day, 0, 0, 0, DateTimeKind.Utc);
                    var tomorowCurrentSession = currentTimeSession.AddDays(1);
                    var offset = DataModel.SessionsContainer.GetSessionOffset(DataModel.CurrentTimeZone, this.range.Period.BasePeriod == BasePeriod.Week, true);
                    currStart = currStart.AddTicks(offset);
                    currEnd = currEnd.AddTicks(offset);
                    // With a negative offset, the window moves a day ahead once now reaches
                    // tomorrow's UTC midnight plus the offset. For example, with an offset of -2 h
                    // at 23:00 UTC, the limit is 22:00, which is not after 23:00, so both bounds
                    // shift by one day.
                    if (offset < 0 && now >= tomorowCurrentSession.AddTicks(offset))
                    {
                        currStart = currStart.AddDays(1);
                        currEnd = currEnd.AddDays(1);
                    }
                }
            }
            else if (this.range.From == this.range.To)
                return;

            if (this.낒날넎 == null || this.낒날넎.Symbol == null)
                return;

            var sessionsContainer = this.InnerSessionContainer ?? DataModel.SessionsContainer;
            // Update calculates only from now onward and records that start. Local later resumes from
            // it, but only if it lies after the range start.
            if (request == 너.ReloadType.Update)
            {
                currStart = Core.Instance.TimeUtils.DateTimeUtcNow;
                this.lastUpdateStart = currStart;
            }
            else if (request == 너.ReloadType.Local)
            {
                if (this.lastUpdateStart != default && this.lastUpdateStart > currStart)
                {
                    currStart = this.lastUpdateStart;
                }
            }

            // Profile 0 covers the computed window, and each later one ends one tick before the
            // previous start and starts one Period earlier; a count of 3 with a one-day period
            // gives today, yesterday and the day before. After an Update request the first profile
            // starts at now, so it is shorter than the rest.
            for (int i = 0; i < this.profilesCount; i++)
            {
                var interval = new ProfileInterval
                {
                    Interval = new Interval<DateTime>(currStart, currEnd)
                };

                this.intervals.Add(interval);
                // ForceReload is true only for Global requests.
                interval.VolumeInfoTask = Core.Instance.VolumeAnalysis.CalculateProfile(new VolumeAnalysisCalculationRequest()
                {
                    Symbol = this.낒날넎.Symbol,
                    From = currStart,
                    To = currEnd,
                    FilteredVolume = DataModel.VolumeAnalysisFilterVolume,
                    CustomStep = 1,
                    DeltaCalculationType = VolumeProfileUtils.ConvertToDeltaCalculationType(DataModel.DeltaCalculationType, 낒날넎.Symbol),
                    ForceReload = request == 너.ReloadType.Global,
                    CustomTickSize = DataModel.CustomTickSize,
                    SessionsContainer = sessionsContainer,
                    CalculatePriceLevels = true
                });

                currEnd = currStart.AddTicks(-1);
                currStart = currStart.AddTicks(-this.Range.Period.Ticks);
            }
            // Sorted oldest first, so Draw places the oldest profile leftmost.
            this.intervals.Sort((p, n) => p.Interval.From.Ticks.CompareTo(n.Interval.From.Ticks));
        }

        public void RequestReload(너.ReloadType request = 너.ReloadType.Full)
        {
            // A request replaces the pending one only when it compares greater, so the order of
            // the 너.ReloadType members decides which reload wins when several are asked for in one tick.
            if (request > ReloadRequest)
                this.ReloadRequest = request;
        }

        /// <summary>
        /// Called at the start of every load and in Dispose; a task whose Progress is null is still
        /// disposed.
        /// </summary>
        private void ClearIntervals()
        {
            foreach (var interval in this.intervals)
            {
                if (interval.VolumeInfoTask != null)
                {
                    interval.VolumeInfoTask.Progress?.AbortLoading();
                    interval.VolumeInfoTask.Dispose();
                    interval.VolumeInfoTask = null;
                }

                interval.VolumeInfoTask = null;
            }
            this.intervals.Clear();
        }

        private void OnCurrentSessionMenuItemClick(TradingPlatform.PresentationLayer.Plugins.NativeMenuItem a)
        {
            // Turns on current-session mode; the Range setter then requests a Full reload if the
            // session bounds differ from the current range.
            this.ShowOnlyCurrentSession = true;
            this.Range = 너.IVolumeAnalysisRanges.낿(DataModel);
        }

        private void OnReloadAllMenuItemClick(TradingPlatform.PresentationLayer.Plugins.NativeMenuItem a)
        {
            this.ReloadAll();
        }

        private void OnReloadMenuItemClick(TradingPlatform.PresentationLayer.Plugins.NativeMenuItem a)
        {
            this.Reload();
        }

        private void OnUpdateMenuItemClick(TradingPlatform.PresentationLayer.Plugins.NativeMenuItem a)
        {
            this.Update();
        }
    }
}
