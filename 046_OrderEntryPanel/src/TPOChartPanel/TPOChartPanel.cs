using ChartPanel.AdditionalScreens;
using ChartPanel.Export;
using ChartPanel.Export.ChartDataCollectors;
using ChartPanel.Panels;
using System;
using System.Drawing;
using System.Linq;
using System.Threading;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Hotkeys.Custom;
using TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.MVC.Controller;
using TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.MVC.Model;
// Resources is a class in 007, not a namespace, and nothing here takes a type from it (TPO_RESOURCES_NAMESPACE is not defined)
#if TPO_RESOURCES_NAMESPACE
using TradingPlatform.PresentationLayer.Plugins.Resources;
#endif
using TradingPlatform.PresentationLayer.Plugins.Hotkeys; // Hotkey
using ChartPanel.AdditionalScreens.TPOChartQuickSettingsScreen; // the quick settings screen's parameters
using TPOChartQuickSettingsScreen = ChartPanel.AdditionalScreens.TPOChartQuickSettingsScreen; // its namespace, as the file names it
using TradingPlatform.PresentationLayer.Plugins.Services.Linking.Models.Scopes;
using TradingPlatform.PresentationLayer.Renderers;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using TradingPlatform.PresentationLayer.Renderers.Chart.Cash;
using TradingPlatform.PresentationLayer.Renderers.Chart.Drawing;
using TradingPlatform.PresentationLayer.Renderers.Chart.DomSurface;
using TradingPlatform.PresentationLayer.Renderers.Chart.Renderer;
using TradingPlatform.PresentationLayer.Renderers.Chart.TPO;
using TradingPlatform.PresentationLayer.Renderers.LadderView;
using TradingPlatform.PresentationLayer.Renderers.Toolbar;

namespace TPOChartPanel
{
    /// <summary>
    /// Represents Time price opportunity panel
    /// </summary>
    public sealed class TPOChartPanel : ChartPanel.ChartPanel
    {
        #region Glyphs.
        private const string DOT_GLYPH_CODE = "\ue966";
        #endregion Glyphs.
        #region Timers
        private static System.Threading.Timer asyncTimer;
        private const int TIMER_PERIOD_MS = 100;
        #endregion Timers.
        /// <summary>
        /// Returns information about TPO chart plugin
        /// </summary>
        /// <returns></returns>
        public static PluginInfo GetInfo()
        {
            var windowsParameters = NativeWindowParameters.Panel;
            windowsParameters.AllowDrop = true;
            windowsParameters.BrowserUsageType = BrowserUsageType.Active;
            return new PluginInfo
            {
                Name = "TPOChartPanel",
                Title = "TPO Chart",
                FolderName = "ChartPanel",
                HelpURL = "https://help.example/analytics-panels/tpo-chart",
                IconName = "tpo.ico",
                Group = PluginGroup.ChartPanel,
                ShortName = "TPO",
                SortIndex = 100,
                WindowParameters = windowsParameters,
                CustomProperties = new System.Collections.Generic.Dictionary<string, object>() { { "SYMBOL_PROVIDER", true }, { "ALLOW_MANUAL_CREATION", true } },
                AllowSaveSymbolAndAccountToTemplate = true,
            };
        }
        public static System.Collections.Generic.IList<SettingItem> GeneralSettings
        {
            get
            {
                // Close confirmation is static, so it is shared by all TPO panels and saved among
                // the general settings, hidden from the settings screen.
                var settings = new System.Collections.Generic.List<SettingItem> {new SettingItemBoolean(nameof(ShowConfirmationOnClosePanel), ShowConfirmationOnClosePanel) { VisibilityMode = VisibilityMode.Hidden }};
                return settings;
            }
            set
            {
                var settingsHolder = new SettingsHolder(value);
                // A missing entry leaves the current value unchanged.
                if (settingsHolder.TryGetValue(nameof(ShowConfirmationOnClosePanel), out var settingItem))
                    ShowConfirmationOnClosePanel = (bool)settingItem.Value;
            }
        }
        public static CustomHotkeysContainer CustomHotkeysContainer { get; set; }
        public static System.Collections.Generic.List<Hotkey> Hotkeys { get; }
        public static System.Collections.Generic.Dictionary<Symbol, System.Collections.Generic.IList<SettingItem>> SettingsForSymbolCache { get; set; } = new(); // as ChartPanel's

        private static bool ShowConfirmationOnClosePanel { get; set; }

        /// <summary>
        /// Reading or writing this member changes the static flag, which affects every TPO panel.
        /// </summary>
        public override bool UseCloseConfirmation
        {
            get => ShowConfirmationOnClosePanel;
            set => ShowConfirmationOnClosePanel = value;
        }

        #region Custom settings
        private bool showTPOStatistics;

        public bool ShowTPOStatistics
        {
            get => showTPOStatistics;
            // The field is always stored, but it is pushed to the chart and the toolbar button
            // only when they exist. Before Initialize, the value is held until the button is
            // created from it.
            set
            {
                showTPOStatistics = value;
                if (this.chart is not null)
                    (this.chart as TPOChart).ShowTPOStatistics = value;
                if (this.showTPOStatisticsButtonItem is not null)
                    this.showTPOStatisticsButtonItem.Checked = value;
            }
        }
        #endregion Custom settings
        #region ToolbarButtonsItems

        private ToolBarRendererButtonItem quickSettingsAggregationButtonItem;
        private ToolBarRendererButtonItem quickSettingsStyleButtonItem;
        private ToolBarRendererButtonItem quickSettingsVolumeAnalysisButtonItem;
        private ToolBarRendererButtonItem showTPOStatisticsButtonItem;
        #endregion ToolbarButtonsItems
        protected override string OESendingSource => "TPO Chart Embedded OE";
        protected override string DefaultExportFileName => "TPO Chart";
        private bool invertTick = false;

        private DateTime lastCheckTime;

        protected override LinkingScope[] AllowedLinkingScopes => new LinkingScope[] { LinkingScope.Symbol, LinkingScope.Account, LinkingScope.OrderParameters };

        private static event Action OnTimerTick;

        /// <summary>
        /// TPO chart.
        /// </summary>
        public TPOChart TPOChart => this.chart as TPOChart;

        internal TPOPanelViewState TPOViewState { get; private set; }

        public TPOChartPanel() : base()
        {
            // Statistics start shown. A restored setting can change this later.
            this.showTPOStatistics = true;
            this.TPOViewState = new TPOPanelViewState();
        }

        public override void Initialize()
        {
            base.Initialize();
            // Chart_OnReplaceCacheItemSeries has an empty body, so this subscription has no
            // effect.
            this.chart.OnReplaceCacheItemSeries += Chart_OnReplaceCacheItemSeries;
            this.chartDataExporter.AddDataCollector(new TPOChartStatisticCollector(this.chart as TPOChart));
            this.tfController.Visible = false;
            this.rangeController.Visible = false;

            this.styleController.Visible = false;
            this.endofbarButtonViewController.Visible = false;

            this.sidebarManager.addOverlayButton.Visible = false;
            this.sidebarManager.addIndicatorButton.Visible = false;
            this.sidebarManager.AllowOverlays = false;

            this.chart.timeScaleRendererSettings.DaySeparatorSettings.Visibility = false;
            this.chart.timeScaleRendererSettings.MonthSeparatorSettings.Visibility = false;
            this.chart.timeScaleRendererSettings.YearSeparatorSettings.Visibility = false;
            // Session separators are the only ones kept visible. Minute, hour and week separators
            // are disallowed, and the getter of Settings also hides their entries.
            this.chart.timeScaleRendererSettings.SessionSeparatorSettings.Visibility = true;
            this.chart.timeScaleRendererSettings.MinuteSeparatorSettings.Allowed = false;
            this.chart.timeScaleRendererSettings.HourSeparatorSettings.Allowed = false;
            this.chart.timeScaleRendererSettings.WeekSeparatorSettings.Allowed = false;
            this.CustomPluginTitle = new SymbolInPluginTitle(this);
            // Sets the main window's horizontal scale to 4 through CheckAndSetXScale.
            this.chart.MainWindow.CheckAndSetXScale(4);
            this.ShowOe = false;
            this.chart.QuickOERenderer.Visible = false;

            if (this.chart.EndofBarRenderer != null)
                this.chart.EndofBarRenderer.Visible = false;

            // Setting the drawing type to None hides the standard drawing manager on this panel.
            this.chart.Controller.ExecuteCommand(new ChartMvcCommand(ModelDataType.Style), ChartDrawingType.None); // Type in the file; the controller sets the drawing type on Style
            //Hide standard drawing manager

            // The history aggregation range comes from the TPO history range, so loaded data
            // matches what the TPO settings ask for.
            this.chart.Controller.ExecuteCommand(new ChartMvcCommand(ModelDataType.HistoryAggregationRange), (this.chart as TPOChart).TPOChartSettings.HistoryRange.RangeType);
            this.VolumeAnalisisBar.AllowPowerTrades = false;
            this.VolumeAnalisisBar.AllowCluster = false;
            this.VolumeAnalisisBar.AllowStepProfile = false;
            this.VolumeAnalisisBar.AllowTimeAndSales = false;
            this.VolumeAnalisisBar.AllowPowerTrades = false;
            this.VolumeAnalisisBar.AllowTimeStatistics = false;
            this.VolumeAnalisisBar.AllowTimeHistogram = false;
            this.VolumeAnalisisBar.AllowVWAP = false;
            this.VolumeAnalisisBar.AllowCustomProfile = false;

            this.ShowVABar = true;

            // Subscribes this panel to the shared static tick. Dispose removes the subscription.
            OnTimerTick += OrderFlowSurfacePanelNew_OnTimerTick;

            this.quickSettingsAggregationButtonItem = new ToolBarRendererButtonItem
            {
                ContentType = ToolBarRendererButtonItemContentType.Text,
                Font = Resources.Fonts.UbuntuBold10, // the font set is Resources.Fonts
                Padding = 5,
                Height = 20,
                TextCorrectionY = -2,
                Tag = TPOChartQuickSettingsScreen.TPOChartQuickSettingsScreenType.Aggregation,
            };
            this.topToolBarRenderer.AddItem(this.quickSettingsAggregationButtonItem);
            this.quickSettingsAggregationButtonItem.OnMouseClick += QuickSettingsItem_OnMouseClick;

            this.quickSettingsStyleButtonItem = new ToolBarRendererButtonItem()
            {
                ContentType = ToolBarRendererButtonItemContentType.Text,
                Font = Resources.Fonts.UbuntuBold10, // the font set is Resources.Fonts
                Padding = 5,
                Height = 20,
                TextCorrectionY = -2,
                Tag = TPOChartQuickSettingsScreen.TPOChartQuickSettingsScreenType.Style,
            };
            this.topToolBarRenderer.AddItem(this.quickSettingsStyleButtonItem);
            this.quickSettingsStyleButtonItem.OnMouseClick += QuickSettingsItem_OnMouseClick;

            this.quickSettingsVolumeAnalysisButtonItem = new ToolBarRendererButtonItem()
            {
                ContentType = ToolBarRendererButtonItemContentType.Glyph,
                Font = Resources.Fonts.UbuntuBold10, // the font set is Resources.Fonts
                Padding = 5,
                Height = 20,
                TextCorrectionY = -2,
                Tag = TPOChartQuickSettingsScreen.TPOChartQuickSettingsScreenType.VolumeAnalysis,
                Mode = ToolBarRendererImageButtonItemMode.SuggestedSizeWithoutMargin,
                Glyph = TPOChartPanel.DOT_GLYPH_CODE,
                ColorStyle = ToolBarRendererButtonItemColorStyle.Glyph
            };
            this.topToolBarRenderer.AddItem(this.quickSettingsVolumeAnalysisButtonItem);
            this.quickSettingsVolumeAnalysisButtonItem.OnMouseClick += QuickSettingsItem_OnMouseClick;

            //TPO Statistics
            this.showTPOStatisticsButtonItem = new()
            {
                Width = 20,
                Height = 20,
                Mode = ToolBarRendererImageButtonItemMode.SuggestedSizeWithoutMargin,
                Padding = 5,
                Glyph = "\ue974",
                Checked = this.ShowTPOStatistics,
                HorizontalAligment = ToolBarRendererBaseItemHorizontalAligment.Left
            };
            this.topToolBarRenderer.AddItem(this.showTPOStatisticsButtonItem);
            this.showTPOStatisticsButtonItem.OnMouseClick += this.ShowTPOStatisticsButton_Click;
        }


        /// <summary>
        /// Handler for the static timer event shared by every open panel. Errors are logged and not
        /// rethrown, so one failing panel does not stop the invocation of handlers after it.
        /// </summary>
        private void OrderFlowSurfacePanelNew_OnTimerTick()
        {
            try
            {
                // Only DOM surface history needs the tick, and any other data type is skipped. The
                // buffer is still redrawn every time.
                var surfaceData = this.chart.MainCashItemSeries?.CashItem?.historicalData as DomSurfaceHistoricalData;
                if (surfaceData != null)
                    surfaceData.OnTimerTick();
                this.chart.RedrawBuffer();
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }
        private void Chart_OnReplaceCacheItemSeries(ChartCashItemSeries obj)
        {
        }

        private void QuickSettingsItem_OnMouseClick(ToolBarRendererBaseItem obj)
        {
            Rectangle rec = obj.ClientRectangle;
            // The popup point starts half the button width to the left of the button, and p2 moves
            // it down by the button height so the screen opens under the toolbar item.
            Point p1 = this.topToolBarRenderer.PointToScreen(rec.X - rec.Width / 2, rec.Y);
            Point p2 = new Point(p1.X, p1.Y + rec.Height);

            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
            {
                Name = "TPOChartQuickScreen",
                Parameters = new PluginParameters("PARAMETER", new TPOChartQuickSettingsScreenParameters
                {
                    Chart = this.chart as TPOChart,
                    SettingsDelegate = (a, b) => this.ShowPanelSettings(),
                    Type = (TPOChartQuickSettingsScreen.TPOChartQuickSettingsScreenType)obj.Tag
                }).Add("WINDOW_POSITION_TYPE", NativeWindowDefaultPositionType.UnderCursor).Add("POSITION", p2)
            });
        }

        public override System.Collections.Generic.IList<SettingItem> Settings
        {
            set
            {
                var chartGroup = value.GetItemByName("ChartSettings") as SettingItemGroup;
                if (chartGroup != null && chartGroup.Value is System.Collections.Generic.List<SettingItem> groupChildItems)
                {
                    var bidAskColorItem = groupChildItems.GetItemByName("BidAskColors") as SettingItemPairColor;
                    if (bidAskColorItem is not null)
                    {
                        // A copy of the bid/ask pair colour, renamed to "pairlineColor", is added
                        // as a "Data style" group before base.Settings runs, so the base panel
                        // finds its data style under that name. The getter hides "Data style"
                        // again, so users never see the duplicate.
                        var dataStyleGroup = bidAskColorItem.GetCopy();
                        dataStyleGroup.Name = "pairlineColor";
                        groupChildItems.Add(new SettingItemGroup("Data style", new System.Collections.Generic.List<SettingItem>() { dataStyleGroup }));
                    }
                }
                // The base settings must be applied first: the TPO groups below are read through
                // this.TPOChart, which the base setter configures.
                base.Settings = value;
                var tpoGroup = value.GetItemByName("TPOChartGroup") as SettingItemGroup;
                if (tpoGroup != null && tpoGroup.Value is System.Collections.Generic.List<SettingItem> groupItems)
                    this.TPOChart.TPOChartSettings.Settings = groupItems;

                var tpoStatisticGroup = value.GetItemByName("TPOStatisticGroup") as SettingItemGroup;
                if (tpoStatisticGroup != null && tpoStatisticGroup.Value is System.Collections.Generic.List<SettingItem> groupTPOStatisticItems)
                    this.TPOChart.tpoChartStatisticrender.Settings = groupTPOStatisticItems;

                var tpoViewState = value.GetItemByName("TPOViewState") as SettingItemGroup;
                if (tpoViewState is not null)
                    if (tpoViewState.Value is System.Collections.Generic.IList<SettingItem> tpoViewStateItems)
                        this.TPOViewState.Settings = tpoViewStateItems;

                // Restoring the cash item settings is wrapped so a failure there is logged and the
                // chart, statistic and view-state groups already applied are kept.
                try
                {
                    var tpoCashItemGroup = value.GetItemByName("TPOCashItemGroup") as SettingItemGroup;
                    if (tpoCashItemGroup != null && tpoCashItemGroup.Value is System.Collections.Generic.List<SettingItem> tpoCashItemGroupItems)
                        ((TPOChartCasheItem)this.TPOChart.CashItem).Settings = tpoCashItemGroupItems;
                }
                catch (Exception ex)
                {
                    Core.Instance.Loggers.Log(ex);
                }
            }
            get
            {
                // Items that do not apply to a TPO chart are hidden, not removed, so they still
                // round-trip through save and restore.
                var settings = base.Settings as System.Collections.Generic.List<SettingItem>;
                if (settings != null)
                {
                    foreach (var settingItem in settings)
                    {
                        if (settingItem.Name == "ChartSettings")
                        {
                            if (settingItem.Value is System.Collections.Generic.List<SettingItem> groupItems)
                            {
                                foreach (var item in groupItems)
                                {
                                    if (item.Name is "PriceScaleGroup" or "VolumeBarsGroup" or "ShowAllSessions" or "marginTop" or "marginBottom" or "marginRightMeasurement" or "marginRight" or "Data style" or "isResetOnSessionBoundaryEnabled" or "ChartSessionsRendererSettings")
                                        item.VisibilityMode = VisibilityMode.Hidden;

                                    if (item.Name == "Time scale")
                                    {
                                        if (item.Value is System.Collections.Generic.List<SettingItem> values)
                                        {
                                            foreach (var value in values)
                                            {
                                                if (value.Name is "MinuteSeparators" or "HourSeparators" or "WeekSeparators" or "YearSeparators" or "DaySeparators" or "MonthSeparators" or "TimeScaleImportentFont")
                                                    value.VisibilityMode = VisibilityMode.Hidden;
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }
                }

                // This assumes base.Settings is a List<SettingItem>. If the cast gives null, the
                // Add calls here throw.
                var tpoChartGroup = new SettingItemGroup("TPOChartGroup", this.TPOChart.TPOChartSettings.Settings);
                settings.Add(tpoChartGroup);

                var tpoChartStatisticGroup = new SettingItemGroup("TPOStatisticGroup", this.TPOChart.tpoChartStatisticrender.Settings);
                settings.Add(tpoChartStatisticGroup);

                // If the cash item settings cannot be read, the group is left out and the rest of
                // the settings are still returned.
                try
                {
                    var tpoCashItemGroup = new SettingItemGroup("TPOCashItemGroup", ((TPOChartCasheItem)this.TPOChart.CashItem).Settings);
                    settings.Add(tpoCashItemGroup);
                }
                catch (Exception ex)
                {
                    Core.Instance.Loggers.Log(ex);
                }

                // View state is saved with the panel but kept hidden from the settings screen.
                settings.Add(new SettingItemGroup("TPOViewState", TPOViewState.Settings) { VisibilityMode = VisibilityMode.Hidden });
                return settings;
            }
        }

        /// <inheritdoc/>
        public override System.Collections.Generic.IList<SettingItem> SettingsToLayout
        {
            get
            {
                // The cash item group is removed from the layout copy, so saved layouts hold the
                // chart, statistic and view-state groups but not the cash item state.
                var layoutItems = base.SettingsToLayout;
                var cashItemGroupSettingsToLayot = layoutItems.GetItemByName("TPOCashItemGroup");
                if (cashItemGroupSettingsToLayot is not null)
                    layoutItems.Remove(cashItemGroupSettingsToLayot);
                return layoutItems;
            }
        }

        public override void Localize()
        {
            base.Localize();
            this.quickSettingsAggregationButtonItem.Text = loc._("AGGREGATION");
            this.quickSettingsStyleButtonItem.Text = loc._("STYLE");
            this.quickSettingsVolumeAnalysisButtonItem.Text = loc._("VOLUME ANALYSIS");

            if (this.showTPOStatisticsButtonItem is not null)
                this.showTPOStatisticsButtonItem.Tooltip = loc._("Show/Hide TPO statistics");
        }

        public override System.Collections.Generic.IList<SettingItem> SettingsForSymbol
        {
            get
            {
                try
                {
                    var list = new System.Collections.Generic.List<SettingItem>();
                    // This goes through the full Settings getter, so a new group object is built
                    // here. Its Value is replaced by a filtered list holding only "UseCustomStep"
                    // and "CustomStep", so the per-symbol cache keeps just the price step.
                    var groupItem = this.Settings.GetItemByName("TPOChartGroup") as SettingItemGroup;
                    if (groupItem is not null)
                    {
                        groupItem.Value = ((System.Collections.Generic.List<SettingItem>)groupItem.Value).Where((SettingItem si) => si.Name == "UseCustomStep" || si.Name == "CustomStep").ToList();
                        list.Add(groupItem);
                    }
                    list.AddRange(base.SettingsForSymbol);
                    return list;
                }
                catch (Exception ex)
                {
                    Core.Instance.Loggers.Log(ex);
                    return new System.Collections.Generic.List<SettingItem>();
                }
            }
        }

        public override void ProcessSettingsVisualGroups(System.Collections.Generic.IList<SettingItem> settings)
        {
            base.ProcessSettingsVisualGroups(settings);

            // The numbers are the order indexes of the visual groups: General 5, Volume Analysis
            // 23, Initial Balance 25, TPO statistics 26.
            var generalVisualGroup = new SettingItemVisualGroup(loc._("General"), 5);
            var TPOGroupItems = new[] { "TPOChartGroup" };
            settings.ApplyVisualGroup(generalVisualGroup, TPOGroupItems);

            var VolumeAnalysisSettingsVisualGroup = new SettingItemVisualGroup(loc._("Volume Analysis"), 23);
            // Each path names a child inside TPOChartGroup, so single items are moved into the
            // Volume Analysis group while the rest stay under General.
            if (settings.GetItemByName("TPOChartGroup") is SettingItemGroup TPOGroup)
            {
                settings.ApplyVisualGroup(VolumeAnalysisSettingsVisualGroup, new[] { "TPOChartGroup", "VolumeProfileContentSettings" });
                settings.ApplyVisualGroup(VolumeAnalysisSettingsVisualGroup, new[] { "TPOChartGroup", "TPO_SynhronizeVolumeAnalysisCustomeStepWithTPOCustomeStep" });
                settings.ApplyVisualGroup(VolumeAnalysisSettingsVisualGroup, new[] { "TPOChartGroup", "TPO_VolumeAnalysisValueAreaDrawLinesMode" });
                settings.ApplyVisualGroup(VolumeAnalysisSettingsVisualGroup, new[] { "TPOChartGroup", "TPO_VolumeAnalysisValueAreaLineOptions" });
                settings.ApplyVisualGroup(VolumeAnalysisSettingsVisualGroup, new[] { "TPOChartGroup", "TPO_VolumeAnalysisPOCDrawLinesMode" });
                settings.ApplyVisualGroup(VolumeAnalysisSettingsVisualGroup, new[] { "TPOChartGroup", "TPO_VolumeAnalysisPOCLineOptions" });
            }

            var InitialBalanceVisualSettingsGroup = new SettingItemVisualGroup(loc._("Initial Balance"), 25);
            if (settings.GetItemByName("TPOChartGroup") is SettingItemGroup TPOGroup2)
            {
                // Any TPO item whose name contains "initialbalance", in any letter case, goes into
                // the Initial Balance group, so new items with that name are grouped without
                // listing them here.
                foreach (var initialBalanceItem in ((System.Collections.Generic.List<SettingItem>)TPOGroup2.Value).Where((SettingItem s) => s.Name.ToLower().Contains("initialbalance")))
                    settings.ApplyVisualGroup(InitialBalanceVisualSettingsGroup, new[] { "TPOChartGroup", initialBalanceItem.Name });
            }

            var TPOStatisticsVisualGroup = new SettingItemVisualGroup(loc._("TPO statistics"), 26);
            var TPOStatisticItems = new[] { "TPOStatisticGroup" };
            settings.ApplyVisualGroup(TPOStatisticsVisualGroup, TPOStatisticItems);
        }


        /// <inheritdoc/>
        public override void Dispose()
        {
            // OnTimerTick is static and shared by all panels. Unsubscribing here stops the static
            // event from holding a disposed panel and redrawing its chart.
            OnTimerTick -= OrderFlowSurfacePanelNew_OnTimerTick;
            base.Dispose();
        }

        /// <inheritdoc/>
        public override void OnAsyncTimer()
        {
            base.OnAsyncTimer();
            this.TickLoading();
            // Runs at most once every 180 seconds of UTC time. On the first call lastCheckTime is
            // DateTime.MinValue, so the gap is huge; that call only records the current time and
            // skips CheckLicense, and the first check comes about 180 seconds later.
            if ((Core.Instance.TimeUtils.DateTimeUtcNow - this.lastCheckTime).TotalSeconds > 180)
            {
                // MinValue marks "never checked", so the first pass through this block only sets
                // the baseline.
                if (this.lastCheckTime != DateTime.MinValue)
                    (this.chart as TPOChart).CheckLicense();
                this.lastCheckTime = Core.Instance.TimeUtils.DateTimeUtcNow;
            }
        }

        protected override Chart ChartFactory()
        {
            return new TPOChart(this.Window, this, this.FormattedValueProvider);
        }

        protected override void InitializeSymbolLookup()
        {
            this.symbolController = new ToolBarRendererSymbolItem()
            {
                Owner = this,
            };

            this.symbolController.ValueChanged += SymbolController_ValueChanged;
            this.symbolController.OnDoDragDrop += SymbolController_OnDoDragDrop;
        }

        protected override HistoryAggregation DefaultHistoryAggregation => (this.chart as TPOChart).TPOChartSettings.BuildFromHistoryAggregation;

        protected override System.Collections.Generic.Dictionary<Symbol, System.Collections.Generic.IList<SettingItem>> SettingsForSymbolCacheActive => SettingsForSymbolCache;

        protected override void ShowPanelSettings(string group = "View", ICustomizable customizable = null)
        {
            // The group argument is ignored, and "General" is always used because that is where
            // the TPO groups are placed.
            base.ShowPanelSettings("General", customizable);
        }

        protected override void Model_ModelItemChanged(MvcModelItemBase<ModelDataType> item)
        {
            // On a time zone change the TPO cash item state is cleared and the chart refreshed,
            // and the base handler is not called. Any other change, or a change when no cash item
            // is present, goes to the base handler.
            if (item.ItemType == ModelDataType.TimeZone && this.chart.MainCashItemSeries is not null && this.chart.MainCashItemSeries.CashItem is not null)
            {
                (this.chart.MainCashItemSeries.CashItem as TPOChartCasheItem).ClearState();
                this.chart.RefreshChart();
            }
            else
                base.Model_ModelItemChanged(item);
        }

        protected override void OnTimeZoneChanged()
        {
            // Session-based letter profiles depend on the time zone, so the cached state is
            // cleared before the base handler reacts to the change.
            if ((this.chart as TPOChart).CashItem is TPOChartCasheItem tpoCashItem)
                tpoCashItem.ClearState();

            base.OnTimeZoneChanged();
        }

        private void ShowTPOStatisticsButton_Click(ToolBarRendererBaseItem item)
        {
            this.ShowTPOStatistics = !this.ShowTPOStatistics;
        }

        private void TickLoading()
        {
            //Volume analysis loading
            this.invertTick = !this.invertTick;

            // The toggle above runs before this guard, so the blink phase keeps advancing even
            // when there is no chart yet.
            if (this.chart is null)
                return;

            var successBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.SuccessColor);
            var warningBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.WarningColor);
            if (this.chart.VolumeAnalysisRenderersSet.ExternalVolumeAnalysisIsLoading)
            {
                // A null glyph hides the dot for this tick. The warning brush marks loading, and
                // the success brush in the else branch marks finished.
                this.quickSettingsVolumeAnalysisButtonItem.Glyph = this.invertTick ? null : TPOChartPanel.DOT_GLYPH_CODE;
                this.quickSettingsVolumeAnalysisButtonItem.FontBrushActive = warningBrush;
            }
            else
            {
                this.quickSettingsVolumeAnalysisButtonItem.Glyph = TPOChartPanel.DOT_GLYPH_CODE;
                this.quickSettingsVolumeAnalysisButtonItem.FontBrushActive = successBrush;
            }
            // The button stays active only while the volume profile content is enabled, whatever
            // the loading state.
            this.quickSettingsVolumeAnalysisButtonItem.Active = (this.chart as TPOChart).TPOChartSettings.VolumeProfileContentSettings.Enabled;
            // Marks the toolbar background for repaint so the glyph, brush and Active changes show
            // without waiting for some other redraw.
            this.topToolBarRenderer.BGisDirty();
        }

        /// <summary>
        /// Callback for the static timer. It raises the event once for all subscribed panels.
        /// </summary>
        private static void AsyncTimer(object sender)
        {
            OnTimerTick?.Invoke();
        }
    }
}
