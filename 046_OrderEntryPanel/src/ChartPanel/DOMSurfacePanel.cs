/*
 * Hosts a chart panel that shows a DOM surface: order-book depth over time, drawn by renderers
 * stacked around the main price renderer, together with trades, gaps, volume and a left profile.
 * Initialize builds those renderers, hides chart controls and volume analysis options, and adds
 * toolbar items for coloring mode, quick settings, order-book display, auto-centering and
 * info-window mode. A static timer raises a static event every 100 ms. On each tick, every
 * subscribed panel copies its renderer settings into the current DomSurfaceHistoricalData, ticks
 * that history and redraws. The Settings property merges the base chart settings with the
 * order-flow and volume renderer settings and restores them by the same group names, while
 * OnAsyncTimer also runs a periodic licence check and resynchronizes the coloring combo box.
 */
namespace ChartPanel
{
    using System;
    using System.Collections.Generic;
    using System.Drawing;
    using System.Linq;
    using System.Threading;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Utils.Extensions;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Plugins.Hotkeys;
    using TradingPlatform.PresentationLayer.Plugins.Hotkeys.Custom;
    using TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.MVC.Controller;
    using static TradingPlatform.PresentationLayer.Plugins.Resources; // Resources is a class in 007 (Fonts)
    using TradingPlatform.PresentationLayer.Plugins.Services.Linking.Models.Scopes;
    using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
    using TradingPlatform.PresentationLayer.Renderers;
    using TradingPlatform.PresentationLayer.Renderers.Chart;
    using TradingPlatform.PresentationLayer.Renderers.Chart.DomSurface;
    using TradingPlatform.PresentationLayer.Renderers.Chart.InfoWindow;
    using TradingPlatform.PresentationLayer.Renderers.Toolbar;

    /// <summary>
    /// The chart is created by ChartFactory as a DomSurfaceChart, and many members here cast
    /// this.chart to that type, so those casts depend on the factory.
    /// </summary>
    public class DOMSurfacePanel : ChartPanel, ISupportAutocentering
    {
        /// <summary>
        /// Used as both the due time and the period of the shared timer, and also as the plugin
        /// SortIndex in GetInfo.
        /// </summary>
        private const int TIMER_PERIOD_MS = 100;

        /// <summary>
        /// Created in Initialize; UpdateSettings and ApplySettingToDOMSurfaceHistoricalData treat a
        /// null value as not yet initialized.
        /// </summary>
        public DomSurfaceRenderer domSurfaceRenderer;
        public DomSurfaceGapsRenderer domSurfaceGapsRenderer;

        private ToolbarRendererComboBoxItem coloringModeComboItem;
        private ToolBarRendererButtonItem quickSettingsButtonItem;
        /// <summary>
        /// Its TradesOrderFlowRendererSettings object is the one settings instance shared with
        /// domSurfaceRenderer, the chart, the quick settings screen and the settings tree.
        /// </summary>
        public DomSurfaceTradesRenderer tradesOrderFlowRenderer;
        public DomSurfaceVolumeRenderer domSurfaceVolumeRenderer;
        private ToolBarRendererButtonItem showOrderBookButtonItem;
        private ToolBarRendererButtonItem autoCenterButtonItem;
        private ToolBarRendererButtonItem detailedViewButtonItem;

        /// <summary>
        /// Static, so one timer serves every open DOM surface panel; the first panel to run
        /// Initialize creates it, and later panels do not replace it.
        /// </summary>
        private static Timer asyncTimer;

        /// <summary>
        /// Registers the panel with the platform: name, title, folder, icon, chart group and window
        /// parameters that allow drag-and-drop and browser use; the custom properties mark it as a
        /// symbol provider that can be created manually.
        /// </summary>
        public static PluginInfo GetInfo()
        {
            var windowsParams = NativeWindowParameters.Panel;
            windowsParams.AllowDrop = true;
            windowsParams.BrowserUsageType = BrowserUsageType.Enabled;

            return new PluginInfo()
            {
                Name = "DomSurfacePanel",
                Title = "DOM surface",
                FolderName = "ChartPanel",
                IconName = "dsf.ico",
                Group = PluginGroup.Charts,
                ShortName = "DSf",
                SortIndex = TIMER_PERIOD_MS,
                WindowParameters = windowsParams,
                HelpURL = "https://help.tradingdocs.example/analytics-panels/dom-surface",
                CustomProperties = new Dictionary<string, object>
                {
                    { "SYMBOL_PROVIDER", true },
                    { "ALLOW_MANUAL_CREATION", true },
                },

                AllowSaveSymbolAndAccountToTemplate = true,
            };
        }

        /// <summary>
        /// Source label the embedded order entry attaches to orders sent from this panel.
        /// </summary>
        protected override string OESendingSource => "DOM Surface Embedded OE";

        /// <summary>
        /// Reads false while there is no chart, and writes are dropped until the chart exists, so a
        /// value only sticks once Initialize has run.
        /// </summary>
        public bool ShowOrderBook
        {
            get => (this.chart as DomSurfaceChart)?.ShowOrderBook ?? false;
            set
            {
                if (this.chart != null)
                {
                    (this.chart as DomSurfaceChart).ShowOrderBook = value;
                }
            }
        }

        /// <summary>
        /// Defaults to true and keeps its value even before a chart exists.
        /// </summary>
        private bool autoCenter = true;
        /// <summary>
        /// The setter mirrors the value into the chart and the toolbar toggle, so the button is
        /// right whether the value comes from a click or from saved settings.
        /// </summary>
        public bool AutoCenter
        {
            get => this.autoCenter;
            set
            {
                this.autoCenter = value;
                if (this.chart != null)
                {
                    ((DomSurfaceChart)this.chart).AutoCenter = value;
                }

                if (this.autoCenterButtonItem != null)
                {
                    this.autoCenterButtonItem.Checked = value;
                }
            }
        }

        /// <summary>
        /// Read by UpdateHistoryFromTime; TimeSpan.Zero means no lower time bound.
        /// </summary>
        private TimeSpan historyDepth;
        public TimeSpan HistoryDepth
        {
            get => this.historyDepth;
            // Equal values return early, so the per-tick assignment from
            // ApplySettingToDOMSurfaceHistoricalData recomputes HistoryFromTime only when the
            // depth changes; between such changes or a series replacement, the start time stays
            // where it was set.
            set
            {
                if (this.historyDepth == value)
                {
                    return;
                }

                this.historyDepth = value;
                this.UpdateHistoryFromTime();
            }
        }


        /// <summary>
        /// Static and shared by all DOM surface panels: the getter emits one hidden boolean for the
        /// close confirmation, and the setter reads it back by the same name and ignores a list
        /// without it.
        /// </summary>
        public static IList<SettingItem> GeneralSettings
        {
            get => new List<SettingItem>
                        {
                            new SettingItemBoolean(nameof(ShowConfirmationOnClosePanel), ShowConfirmationOnClosePanel)
                            {
                                VisibilityMode = VisibilityMode.Hide,
                            },
                        };

            set
            {
                SettingsHolder holder = new SettingsHolder(value);

                if (holder.TryGetValue(nameof(ShowConfirmationOnClosePanel), out SettingItem settingItem))
                {
                    ShowConfirmationOnClosePanel = (bool)settingItem.Value;
                }
            }
        }

        /// <summary>
        /// Static backing value, so changing the close confirmation through UseCloseConfirmation in
        /// one panel changes it for all of them.
        /// </summary>
        private static bool showConfirmationOnClosePanel;
        private static bool ShowConfirmationOnClosePanel
        {
            get => showConfirmationOnClosePanel;
            set => showConfirmationOnClosePanel = value;
        }

        public override bool UseCloseConfirmation
        {
            get => ShowConfirmationOnClosePanel;
            set => ShowConfirmationOnClosePanel = value;
        }

        /// <summary>
        /// The panel links only by symbol, account and order parameters.
        /// </summary>
        protected override LinkingScope[] AllowedLinkingScopes => new[] { LinkingScope.Symbol, LinkingScope.Account, LinkingScope.OrderParameters };

        /// <summary>
        /// Must run after base.Initialize, which creates the chart, toolbar and controllers used
        /// below. It subscribes to the chart's series-replacement and order-book-change events; the
        /// order-book handler is removed again in Dispose.
        /// </summary>
        public override void Initialize()
        {
            base.Initialize();
            domSurfaceRenderer = new DomSurfaceRenderer(chart);
            this.domSurfaceRenderer.UseInAutoScale = false;

            domSurfaceRenderer.ThemeChanged(true);

            // Inserts at the index before the renderer that precedes mainPriceRenderer: with the
            // price renderer at index 3, the surface goes to index 2 and the price renderer shifts
            // to 4.
            chart.MainWindow.Renderers.Insert(
                chart.MainWindow.Renderers.IndexOf(chart.mainPriceRenderer) - 1,
                domSurfaceRenderer);

            chart.OnReplaceCacheItemSeries += this.Chart_OnReplaceCacheItemSeries;

            ((DomSurfaceChart)chart).ShowOrderBookChanged += this.ShowOrderBook_ValueChanged;

            // Appended last; every later insert is placed relative to an earlier renderer, so this
            // one stays at the end.
            this.chart.MainWindow.Renderers.Add(new DomSurfaceOverlaysRenderer());

            // The trades renderer goes right after the main price renderer, and the gaps, volume
            // and left-profile renderers then chain after it in that order, each placed by IndexOf
            // of the one before.
            this.tradesOrderFlowRenderer = new DomSurfaceTradesRenderer((DomSurfaceChart)chart);
            this.tradesOrderFlowRenderer.ThemeChanged(true);
            this.chart.MainWindow.Renderers.Insert(
                chart.MainWindow.Renderers.IndexOf(this.chart.mainPriceRenderer) + 1,
                this.tradesOrderFlowRenderer);

            // The same settings object is handed to the surface renderer and to the chart, so a
            // change made through the trades renderer's settings reaches both without copying.
            domSurfaceRenderer.OrderFlowRendererSettings = this.tradesOrderFlowRenderer.TradesOrderFlowRendererSettings;
            ((DomSurfaceChart)chart).DomSurfaceSettings = this.tradesOrderFlowRenderer.TradesOrderFlowRendererSettings;


            // DomSurfaceGapsRenderer must be added before the volume renderer to avoid collision with cluster renderer
            this.domSurfaceGapsRenderer = new DomSurfaceGapsRenderer();
            this.chart.MainWindow.Renderers.Insert(
                chart.MainWindow.Renderers.IndexOf(this.tradesOrderFlowRenderer) + 1,
                this.domSurfaceGapsRenderer);


            this.domSurfaceVolumeRenderer = new DomSurfaceVolumeRenderer();
            this.domSurfaceVolumeRenderer.ThemeChanged(true);
            this.chart.MainWindow.Renderers.Insert(
                chart.MainWindow.Renderers.IndexOf(this.domSurfaceGapsRenderer) + 1,
                this.domSurfaceVolumeRenderer);

            // Removed first and then reinserted, so IndexOf is taken on the list without it,
            // moving the left profile from its base position to just after the volume renderer.
            var leftProfileRenderer = chart.VolumeAnalysisRenderersSet.LeftProfileRenderer;
            this.chart.MainWindow.Renderers.Remove(leftProfileRenderer);
            this.chart.MainWindow.Renderers.Insert(
                chart.MainWindow.Renderers.IndexOf(this.domSurfaceVolumeRenderer) + 1,
                leftProfileRenderer);

            this.tfController.Visible = false;
            this.rangeController.Visible = false;
            this.styleController.Visible = false;
            this.endofbarButtonViewController.Visible = false;
            this.sidebarManager.addOverlayButton.Visible = true;
            this.sidebarManager.addIndicatorButton.Visible = false;

            this.chart.timeScaleRendererSettings.DaySeparatorSettings.Visibility = true;
            this.chart.timeScaleRendererSettings.HourSeparatorSettings.Visibility = true;
            this.chart.timeScaleRendererSettings.MinuteSeparatorSettings.Visibility = true;

            this.CustomPluginTitle = new SymbolInPluginTitle(this);

            this.chart.MainWindow.CheckAndSetXScale();

            // Embedded order entry and the quick OE renderer start hidden; the end-of-bar renderer
            // may be absent, hence the null check.
            this.ShowOe = false;
            chart.QuickOERenderer.Visible = false;

            if (chart.EndofBarRenderer != null)
            {
                chart.EndofBarRenderer.Visible = false;
            }

            this.topToolBarRenderer.AddItem(new ToolBarRendererSeparatorItem()
            {
                Padding = 5,
                Size = 20,
                StartCoord = 5
            });

            // The combo lists three coloring modes whose values are the enum's int values; the
            // initial selection is matched against the current Level2ColoringMode and is null when
            // no item matches.
            this.topToolBarRenderer.AddItem(this.coloringModeComboItem = new ToolbarRendererComboBoxItem()
            {
                Width = 95,
                Height = 20,
                Padding = 5,
                TextCorrectionY = -2,
                Items = this.GetColoringModeItems(),
                HorizontalAligment = ToolBarRendererBaseItemHorizontalAligment.Left,
            });
            this.coloringModeComboItem.SelectedItem = this.coloringModeComboItem.Items.FirstOrDefault(c => c.Value.Equals((int)this.tradesOrderFlowRenderer.TradesOrderFlowRendererSettings.Level2ColoringMode));
            this.coloringModeComboItem.ValueChanged += this.ColoringModeComboItem_ValueChanged;

            // The text is set in Localize, so the button has no label until that runs.
            this.topToolBarRenderer.AddItem(this.quickSettingsButtonItem = new ToolBarRendererButtonItem()
            {
                ContentType = ToolBarRendererButtonItemContentType.Text,
                Font = Resources.Fonts.UbuntuBold10, // the font set is Resources.Fonts
                Padding = 5,
                Height = 20,
                TextCorrectionY = -2,
            });

            this.quickSettingsButtonItem.OnMouseClick += this.QuickSettingsButtonItem_OnMouseClick;

            // Inserted at the index of the quick trading toolbar button, which places it just
            // before that button on the right; its checked state starts from ShowOrderBook.
            this.topToolBarRenderer.InsertItem(
                    this.showOrderBookButtonItem = new ToolBarRendererButtonItem()
                    {
                        Width = 20,
                        Height = 20,
                        Mode = ToolBarRendererImageButtonItemMode.Toggle,
                        Padding = 5,
                        Glyph = ((char)59759).ToString(),
                        Checked = this.ShowOrderBook,
                        HorizontalAligment = ToolBarRendererBaseItemHorizontalAligment.Right,
                    },
                    this.topToolBarRenderer.Items.IndexOf(this.showQuickTradingToolbarButton));


            this.showOrderBookButtonItem.OnMouseClick += this.ShowOrderBookButton_Click;

            // The toggle starts from the AutoCenter field, which is true unless it was set before
            // Initialize.
            this.topToolBarRenderer.AddItem(
                    this.autoCenterButtonItem = new ToolBarRendererButtonItem()
                    {
                        Width = 20,
                        Height = 20,
                        Mode = ToolBarRendererImageButtonItemMode.Toggle,
                        Padding = 5,
                        Glyph = ((char)59706).ToString(),
                        Checked = this.AutoCenter,
                        HorizontalAligment = ToolBarRendererBaseItemHorizontalAligment.Left,
                    });

            this.autoCenterButtonItem.OnMouseClick += this.AutoCenterButton_Click;


            // Starts unchecked; its checked state is later set from the info window mode by its
            // click handler and by the Settings setter.
            this.topToolBarRenderer.AddItem(
                this.detailedViewButtonItem = new ToolBarRendererButtonItem()
                {
                    Width = 20,
                    Height = 20,
                    Mode = ToolBarRendererImageButtonItemMode.Toggle,
                    Padding = 5,
                    Glyph = ((char)59676).ToString(),
                    HorizontalAligment = ToolBarRendererBaseItemHorizontalAligment.Left,
                });

            this.detailedViewButtonItem.OnMouseClick += this.DetailedViewButtonItem_OnMouseClick;


            // Disable volume analysis buttons
            this.VolumeAnalisisBar.AllowCluster = false;
            this.VolumeAnalisisBar.AllowStepProfile = false;
            this.VolumeAnalisisBar.AllowTimeAndSales = false;
            this.VolumeAnalisisBar.AllowPowerTrades = false;
            this.VolumeAnalisisBar.AllowRightProfile = false;
            this.VolumeAnalisisBar.AllowTimeStatistics = false;
            this.VolumeAnalisisBar.AllowTimeHistogram = false;

            // Each panel adds its handler to the static event. The timer below is created only on
            // first use and calls AsyncTimer on a thread-pool thread every 100 ms after an initial
            // 100 ms, so the handler runs off the UI thread.
            OnTimerTick += this.OrderFlowSurfacePanelNew_OnTimerTick;
            // the shared timer that raises OnTimerTick was never started, so no panel's surface took in its book
            asyncTimer ??= new Timer(AsyncTimer, null, TIMER_PERIOD_MS, TIMER_PERIOD_MS);
        }

        /// <summary>
        /// Flips Detailed to Compact and any other mode to Detailed. Switching to Compact also
        /// docks the info window on the left, and the toggle shows as checked only in Detailed
        /// mode.
        /// </summary>
        private void DetailedViewButtonItem_OnMouseClick(ToolBarRendererBaseItem obj)
        {
            if (this.chart.InfoWindowRenderer != null)
            {
                this.chart.InfoWindowRenderer.DisplayVariants = this.chart.InfoWindowRenderer.DisplayVariants == DisplayVariants.Detailed ? DisplayVariants.Compact : DisplayVariants.Detailed;
                if (this.chart.InfoWindowRenderer.DisplayVariants == DisplayVariants.Compact)
                {
                    this.chart.InfoWindowRenderer.Docked = InfoWindowDockingType.Left;
                }

                this.detailedViewButtonItem.Checked = this.chart.InfoWindowRenderer.DisplayVariants == DisplayVariants.Detailed;
            }
        }

        /// <summary>
        /// The toggle's checked state is refreshed by ShowOrderBook_ValueChanged when the chart
        /// raises ShowOrderBookChanged.
        /// </summary>
        private void ShowOrderBookButton_Click(ToolBarRendererBaseItem item)
        {
            this.ShowOrderBook = !this.ShowOrderBook;
        }

        /// <summary>
        /// Handler for the chart's ShowOrderBookChanged event; it rereads the property instead of
        /// receiving a value.
        /// </summary>
        private void ShowOrderBook_ValueChanged()
        {
            if (this.showOrderBookButtonItem != null)
            {
                this.showOrderBookButtonItem.Checked = this.ShowOrderBook;
            }
        }

        /// <summary>
        /// The AutoCenter setter also sets the button's Checked state, keeping it consistent with
        /// the stored value.
        /// </summary>
        private void AutoCenterButton_Click(ToolBarRendererBaseItem item)
        {
            this.AutoCenter = !this.AutoCenter;
        }

        /// <summary>
        /// Opens the quick settings screen at an absolute screen point half a button width left of
        /// the button and one button height lower. For example, a button at X 300, Y 4, width 100,
        /// height 20 converts (250, 4) to screen coordinates, then moves it down by 20.
        /// </summary>
        private void QuickSettingsButtonItem_OnMouseClick(ToolBarRendererBaseItem obj)
        {
            Rectangle rectangle = this.quickSettingsButtonItem.ClientRectangle;
            Point leftPoint = this.topToolBarRenderer.PointToScreen(rectangle.X - (rectangle.Width / 2), rectangle.Y);
            Point pos1 = new Point(leftPoint.X, leftPoint.Y + rectangle.Height);

            // The screen receives the shared order-flow settings, ShowPanelSettings as a callback
            // for opening the full settings, and the chart model.
            var cmd = new ApplicationCommandOpenPlugin
            {
                Name = "DomSurfaceQuickSettingsScreen",
                Parameters = new PluginParameters("PARAMETER", this.tradesOrderFlowRenderer.TradesOrderFlowRendererSettings)
                                            .Add("PARAMETER2", (Action<string, ICustomizable>)this.ShowPanelSettings)
                                            .Add("PARAMETER3", this.chart.Model)
                                            .Add("WINDOW_POSITION_TYPE", NativeWindowDefaultPositionType.Absolute)
                                            .Add("POSITION", pos1),
            };

            Application.Instance.SendCommand(cmd);
        }

        /// <summary>
        /// Runs on the shared timer's thread for each subscribed panel: it syncs settings into the
        /// history, lets the history process its tick and redraws the buffer. The empty catch keeps
        /// an exception in one panel from leaving the multicast invocation, which would stop later
        /// subscribers from being called.
        /// </summary>
        private void OrderFlowSurfacePanelNew_OnTimerTick()
        {
            try
            {
                this.ApplySettingToDOMSurfaceHistoricalData();

                // Null when there is no series, cash item or DOM surface history yet; in that case
                // only the settings sync and the redraw happen.
                var history = this.chart.MainCashItemSeries?.CashItem?.historicalData as DomSurfaceHistoricalData;
                history?.OnTimerTick();

                this.Chart.RedrawBuffer();
            }
            catch
            {
            }
        }

        /// <summary>
        /// Writes the selected item's int value back as the coloring mode; OnAsyncTimer realigns
        /// the combo if the two drift apart.
        /// </summary>
        private void ColoringModeComboItem_ValueChanged()
        {
            this.tradesOrderFlowRenderer.TradesOrderFlowRendererSettings.Level2ColoringMode = (TradesOrderFlowLevel2ColoringMode)this.coloringModeComboItem.SelectedItem.Value;
        }

        protected override Chart ChartFactory()
        {
            return new DomSurfaceChart(this.Window, this, this.FormattedValueProvider);
        }

        /// <summary>
        /// Replaces the base symbol lookup with a toolbar symbol item owned by this panel, wired to
        /// the base class handlers for symbol changes and drag-and-drop.
        /// </summary>
        protected override void InitializeSymbolLookup()
        {
            this.symbolController = new ToolBarRendererSymbolItem()
            {
                Owner = this,
            };

            symbolController.ValueChanged += SymbolController_ValueChanged;
            symbolController.OnDoDragDrop += this.SymbolController_OnDoDragDrop;
        }

        /// <summary>
        /// Raised when the chart swaps its main series: rebinds the trades renderer to the new
        /// history (null if it is not a DomSurfaceHistoricalData) and reapplies HistoryDepth as a
        /// start time on it.
        /// </summary>
        private void Chart_OnReplaceCacheItemSeries(ChartCashItemSeries obj)
        {
            if (this.tradesOrderFlowRenderer != null)
            {
                this.tradesOrderFlowRenderer.HistoricalData = obj.CashItem.historicalData as DomSurfaceHistoricalData;
            }

            this.UpdateHistoryFromTime();
        }

        /// <summary>
        /// Does nothing without a range controller or a selection; otherwise it sends a Range
        /// command whose argument is a two-element array of default DateTime values, not the
        /// selected range.
        /// </summary>
        protected override void SelectHistoryRange()
        {
            if (this.rangeController == null || this.rangeController.SelectedItem == null)
            {
                return;
            }

            this.chart.Controller.ExecuteCommand(new ChartMvcCommand(ModelDataType.Range), new DateTime[2]);
        }

        /// <summary>
        /// Each item is null-checked, so this does nothing for toolbar items that Initialize has
        /// not created yet.
        /// </summary>
        public override void Localize()
        {
            base.Localize();


            if (this.coloringModeComboItem != null)
            {
                this.coloringModeComboItem.Localize(this.PluginInfo.FolderName);
            }

            if (this.quickSettingsButtonItem != null)
            {
                this.quickSettingsButtonItem.Text = loc._("Quick settings").ToUpper();
            }

            if (this.showOrderBookButtonItem != null)
            {
                this.showOrderBookButtonItem.Tooltip = loc._("Show/Hide Order Book");
            }

            if (this.autoCenterButtonItem != null)
            {
                this.autoCenterButtonItem.Tooltip = loc._("Enable auto centering");
            }

            if (this.detailedViewButtonItem != null)
            {
                this.detailedViewButtonItem.Tooltip = loc._("Switch info window mode");
            }
        }

        /// <summary>
        /// The default aggregation is tick-by-tick on last prices.
        /// </summary>
        protected override HistoryAggregation DefaultHistoryAggregation => new HistoryAggregationTick(HistoryType.Last);
        /// <summary>
        /// The getter and setter must agree on names. The getter adds the groups "OrderFlowGroup"
        /// and "volumeGroup" and booleans named by nameof(ShowOrderBook) and nameof(AutoCenter);
        /// the setter looks them up by literal strings, so renaming either side loses the saved
        /// values.
        /// </summary>
        public override IList<SettingItem> Settings
        {
            get
            {

                // Works on the list returned by the base class, so the visibility changes below
                // modify those same items.
                var settings = base.Settings as List<SettingItem>;

                // The separator group of ShowToolbar is reused to place ShowVolumeMarkers and the
                // Show Order Book item next to it.
                var showToolbarItem = settings.GetItemByName("ShowToolbar");
                var toolBarSeparatorItem = showToolbarItem?.SeparatorGroup;


                if (settings != null)
                {
                    foreach (var settingItem in settings)
                    {
                        // Inside ChartSettings this hides the price scale, volume bar, margin,
                        // time-to-next-bar and session-reset items. Of the spread renderer group,
                        // only the ask and bid indicator colors stay visible, and the data style
                        // group is hidden along with its gr_type item.
                        if (settingItem.Name == "ChartSettings")
                        {
                            if (settingItem.Value is List<SettingItem> valueSettingItems)
                            {
                                settingItem.VisibilityMode = VisibilityMode.ShowAsChildren;

                                foreach (SettingItem innerSettingItem in valueSettingItems)
                                {
                                    if (innerSettingItem.Name is "VolumeBarsGroup"
                                        or "PriceScaleGroup"
                                        or "ShowTimeToNextBar"
                                        or "TimeToNextBarFont"
                                        or "marginTop"
                                        or "marginBottom"
                                        or "marginRightMeasurement"
                                        or "TimeToNextBarColor"
                                        or "isResetOnSessionBoundaryEnabled")
                                    {
                                        innerSettingItem.VisibilityMode = VisibilityMode.Hide;
                                    }

                                    if (innerSettingItem.Name == "SpreadRendererGroup" && innerSettingItem.Value is IList<SettingItem> spreadRendererSettingItemsList)
                                    {
                                        foreach (var spreadRendererSettingItem in spreadRendererSettingItemsList)
                                        {
                                            if (spreadRendererSettingItem.Name != "lastPrice_AskIndicatorColor" && spreadRendererSettingItem.Name != "lastPrice_BidIndicatorColor")
                                            {
                                                spreadRendererSettingItem.VisibilityMode = VisibilityMode.Hide;
                                            }
                                        }
                                    }

                                    if (innerSettingItem.Name == "Data style" && innerSettingItem.Value is List<SettingItem> dataStyleSettingItems)
                                    {
                                        foreach (var dataStyleSettingItem in dataStyleSettingItems)
                                        {
                                            if (dataStyleSettingItem.Name == "gr_type")
                                            {
                                                dataStyleSettingItem.Visible = false;
                                            }
                                        }

                                        innerSettingItem.VisibilityMode = VisibilityMode.Hide;
                                    }

                                    if (toolBarSeparatorItem != null && innerSettingItem.Name == "ShowVolumeMarkers")
                                    {
                                        innerSettingItem.SeparatorGroup = toolBarSeparatorItem;
                                    }
                                }
                            }

                        }

                        // CustomTitle is shown as its children, while HistoryType is hidden.
                        if (settingItem.Name == "CustomTitle")
                        {
                            settingItem.VisibilityMode = VisibilityMode.ShowAsChildren;
                        }
                        else if (settingItem.Name == "HistoryType")
                        {
                            settingItem.VisibilityMode = VisibilityMode.Hide;
                        }
                    }
                }

                // The current symbol is pushed into the order-flow settings before their items are
                // read.
                this.tradesOrderFlowRenderer.TradesOrderFlowRendererSettings.CurrentSymbol = this.CurrentSymbol;
                var orderFlowGroup = new SettingItemGroup("OrderFlowGroup", this.tradesOrderFlowRenderer.TradesOrderFlowRendererSettings.Settings);
                settings.Add(orderFlowGroup);

                var volumeGroup = new SettingItemGroup("volumeGroup", this.domSurfaceVolumeRenderer.Settings);
                settings.Add(volumeGroup);

                settings.Add(new SettingItemBoolean(nameof(this.ShowOrderBook), this.ShowOrderBook)
                {
                    Text = loc._("Show Order Book"),
                    SeparatorGroup = toolBarSeparatorItem,
                    SortIndex = 1000
                });

                // Saved with the rest but hidden, so auto-centering survives save and restore
                // without appearing in the settings screen.
                settings.Add(new SettingItemBoolean(nameof(this.AutoCenter), this.AutoCenter)
                {
                    VisibilityMode = VisibilityMode.Hide,
                });

                return settings;

            }

            // Works in three stages: it adjusts the incoming list, passes it to the base setter,
            // then applies the panel's own groups and flags.
            set
            {
                // Copies the BidAskColors item into a new "Data style" group under the name
                // pairlineColor, so the base setter finds a pair line color there.
                if (value.GetItemByName("ChartSettings") is SettingItemGroup chartSettings && chartSettings.Value is List<SettingItem> chartSettingItems)
                {
                    if (chartSettingItems.GetItemByName("BidAskColors") is SettingItemPairColor bidAskColorsSettingItem)
                    {
                        var copyBidAskColorsSettingItem = bidAskColorsSettingItem.GetCopy();
                        copyBidAskColorsSettingItem.Name = "pairlineColor";

                        chartSettingItems.Add(new SettingItemGroup("Data style", new List<SettingItem>() { copyBidAskColorsSettingItem }));
                    }
                }

                // Applies only to lists longer than ten items that lack
                // FormattedValueProviderSI/MinValueForAbbreviate: a Disabled info window becomes
                // Compact, and the info window sort order list is emptied.
                if (value.Count > 10 && value.GetItemByPath("FormattedValueProviderSI", "MinValueForAbbreviate") == null)
                {
                    var displayVariants = value.GetItemByPath("ChartSettings", "Info window", "chart.infoWindow.displayVariants");
                    if (displayVariants != null)
                        if (displayVariants.Value is SelectItem selectItem)
                        {
                            var currentPanelValue = (int)selectItem.Value;
                            if (currentPanelValue == (int)DisplayVariants.Disabled)
                            {
                                ((SelectItem)displayVariants.Value).Value = (int)DisplayVariants.Compact;
                            }
                        }

                    var sortIndexItems = value.GetItemByPath("ChartSettings", "Info window", "SortIndexItems");
                    if (sortIndexItems != null)
                    {
                        sortIndexItems.Value = new List<SettingItem>();
                    }

                }

                base.Settings = value;

                // A missing or differently typed group leaves the matching renderer settings
                // untouched.
                if (value.GetItemByName("OrderFlowGroup") is SettingItemGroup orderFlowGroup && orderFlowGroup.Value is List<SettingItem> orderFlowGroupValue)
                {
                    this.tradesOrderFlowRenderer.TradesOrderFlowRendererSettings.Settings = orderFlowGroupValue;
                }

                if (value.GetItemByName("volumeGroup") is SettingItemGroup volumeGroup && volumeGroup.Value is List<SettingItem> volumeGroupValue)
                {
                    this.domSurfaceVolumeRenderer.Settings = volumeGroupValue;
                }

                // A missing boolean keeps the current ShowOrderBook or AutoCenter value; a present
                // AutoCenter also updates the chart and toolbar through its setter.
                var showOrderBookSetting = value.GetItemByName("ShowOrderBook") as SettingItemBoolean;
                if (showOrderBookSetting != null)
                {
                    this.ShowOrderBook = (bool)showOrderBookSetting.Value;
                }

                var autoCenterSetting = value.GetItemByName("AutoCenter") as SettingItemBoolean;
                if (autoCenterSetting != null)
                {
                    this.AutoCenter = (bool)autoCenterSetting.Value;
                }

                // Runs after the base setter, so the toggle reflects the info window mode just
                // loaded.
                if (this.detailedViewButtonItem != null)
                {
                    this.detailedViewButtonItem.Checked = this.chart.InfoWindowRenderer.DisplayVariants == DisplayVariants.Detailed;
                }
            }
        }

        /// <summary>
        /// Adds an Order Book visual group with Size/Cumulative, Size, Cumulative size and
        /// Imbalance children sorted 9, 10, 20 and 30. It attaches the order-flow renderer settings
        /// to the visual group of ShowSideBar and places OrderFlowGroup under General (5) and
        /// volumeGroup under Volume (50).
        /// </summary>
        public override void ProcessSettingsVisualGroups(IList<SettingItem> settings)
        {
            base.ProcessSettingsVisualGroups(settings);

            var orderBookGroup = new SettingItemVisualGroup("Order Book", 10, null);

            var orderBookSizeCumVGroup = new SettingItemVisualGroup(loc._("Size/Cumulative"), 9, orderBookGroup);
            var orderBookSizeVGroup = new SettingItemVisualGroup(loc._("Size"), 10, orderBookGroup);
            var orderBookCumSizeVGroup = new SettingItemVisualGroup(loc._("Cumulative size"), 20, orderBookGroup);
            var orderBookImbalanceVGroup = new SettingItemVisualGroup(loc._("Imbalance"), 30, orderBookGroup);

            settings.ApplyVisualGroup(orderBookGroup, "ChartSettings", "ColumnsSettings");
            settings.ApplyVisualGroup(orderBookSizeCumVGroup, "ChartSettings", "sizeWithCumSizeColumn");
            settings.ApplyVisualGroup(orderBookSizeVGroup, "ChartSettings", "sizeColumn");
            settings.ApplyVisualGroup(orderBookCumSizeVGroup, "ChartSettings", "cumSizeColumn");
            settings.ApplyVisualGroup(orderBookImbalanceVGroup, "ChartSettings", "imbalanceColumn");

            var showSideBarSettingItem = settings.GetItemByName("ShowSideBar");

            var orderFlowVGroup = showSideBarSettingItem.VisualGroup as SettingItemVisualGroup;
            settings.ApplyVisualGroup(orderFlowVGroup, "orderFlowRendererSettings");

            var generalVGroup = new SettingItemVisualGroup(loc._("General"), 5);
            settings.ApplyVisualGroup(generalVGroup, "OrderFlowGroup");

            var volumeVGroup = new SettingItemVisualGroup(loc._("Volume"), 50);
            settings.ApplyVisualGroup(volumeVGroup, "volumeGroup");
        }

        /// <summary>
        /// The null check limits the redraw to after Initialize has created the surface renderer.
        /// </summary>
        public override void UpdateSettings()
        {
            base.UpdateSettings();

            if (this.domSurfaceRenderer != null)
            {
                this.Chart.RedrawBuffer();
            }
        }

        /// <summary>
        /// Removing the handler from the static OnTimerTick matters because a static event keeps
        /// its handlers; without it, the timer would keep calling into a disposed panel and keep
        /// that panel reachable.
        /// </summary>
        public override void Dispose()
        {
            if (this.Chart is DomSurfaceChart)
            {
                (this.Chart as DomSurfaceChart).ShowOrderBookChanged -= this.ShowOrderBook_ValueChanged;
            }

            OnTimerTick -= this.OrderFlowSurfacePanelNew_OnTimerTick;

            if (this.coloringModeComboItem != null)
            {
                this.coloringModeComboItem.ValueChanged -= this.ColoringModeComboItem_ValueChanged;
            }

            if (this.quickSettingsButtonItem != null)
            {
                this.quickSettingsButtonItem.OnMouseClick -= this.QuickSettingsButtonItem_OnMouseClick;
            }


            base.Dispose();
        }

        /// <summary>
        /// Only "Order Entry" and "Order Book" pass through unchanged; every other group name,
        /// including the default "View", opens the General group.
        /// </summary>
        protected override void ShowPanelSettings(string group = "View", ICustomizable customizable = null)
        {
            if (group == "Order Entry" || group == "Order Book")
            {
                base.ShowPanelSettings(group, customizable);
                return;
            }

            base.ShowPanelSettings("General", customizable);
        }

        /// <summary>
        /// Copies the DOM level count, maximum point count, tick size and history depth from the
        /// order-flow settings into the current DomSurfaceHistoricalData, writing each count only
        /// when it differs. It does nothing without a chart, model, non-fake symbol, surface
        /// renderer, settings or DOM surface history, and it logs exceptions instead of rethrowing
        /// them.
        /// </summary>
        private void ApplySettingToDOMSurfaceHistoricalData()
        {
            try
            {
                if (this.Chart != null && this.Chart.Model != null && this.Chart.Model.Symbol != null && this.Chart.Model.Symbol.State != BusinessObjectState.Fake)
                {
                    if (this.domSurfaceRenderer != null && this.tradesOrderFlowRenderer?.TradesOrderFlowRendererSettings != null)
                    {
                        var history = this.chart.MainCashItemSeries?.CashItem.historicalData as DomSurfaceHistoricalData;
                        if (history != null)
                        {
                            if (history.Level2Count != this.tradesOrderFlowRenderer.TradesOrderFlowRendererSettings.DomLevelsCount)
                            {
                                history.Level2Count = this.tradesOrderFlowRenderer.TradesOrderFlowRendererSettings.DomLevelsCount;
                            }

                            if (history.MaxPointCount != this.tradesOrderFlowRenderer.TradesOrderFlowRendererSettings.MaxPointCount)
                            {
                                history.MaxPointCount = this.tradesOrderFlowRenderer.TradesOrderFlowRendererSettings.MaxPointCount;
                            }

                            // NaN needs its own test because every comparison with NaN is false,
                            // so the difference check alone would never replace an unset tick
                            // size.
                            if (double.IsNaN(history.CustomTickSize) || Math.Abs(history.CustomTickSize - this.chart.Model.CurrentSymbolTickSize) > Double.Epsilon)
                            {
                                history.CustomTickSize = this.chart.Model.CurrentSymbolTickSize;
                            }

                            // Goes through the property, which returns early when the depth is
                            // unchanged.
                            this.HistoryDepth = this.tradesOrderFlowRenderer.TradesOrderFlowRendererSettings.HistoryDepth;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }

        /// <summary>
        /// DateTime.MinValue marks that no check time has been recorded yet.
        /// </summary>
        private DateTime lastCheckTime = DateTime.MinValue;
        /// <summary>
        /// Applies settings to the history before the base work, then runs the licence check and
        /// the combo resync.
        /// </summary>
        public override void OnAsyncTimer()
        {
            this.ApplySettingToDOMSurfaceHistoricalData();
            base.OnAsyncTimer();

            // The first call only records the time; later calls check once more than 180 seconds
            // have passed. For example, a first call at second 0 records 0, and the call at second
            // 181 checks and records 181.
            if ((Core.Instance.TimeUtils.DateTimeUtcNow - this.lastCheckTime).TotalSeconds > 180)
            {
                if (this.lastCheckTime != DateTime.MinValue)
                {
                    const string DOM_SURFACE_PACKAGE_LICENSE = "DOMSURFACE_PACKAGE";
                    var isAllowed = (Core.Instance.Licences.GetLicenceRuleItem(DOM_SURFACE_PACKAGE_LICENSE) ?? Core.Instance.Licences.GetLicenceRuleItem("ALLINONE_PACKAGE")) != null;
                    var isAllowedBySymbol = Core.Instance.RulesManager.IsAllowedBySymbol(this.Chart?.Model?.Symbol, "ALLINONE_PACKAGE") || Core.Instance.RulesManager.IsAllowedBySymbol(this.Chart?.Model?.Symbol, DOM_SURFACE_PACKAGE_LICENSE);
                    // Access is granted by either package licence or by the symbol rules for
                    // either package; with none of the four, the DOM surface cache is cleared, the
                    // chart is refreshed and a licence error is reported.
                    if (!isAllowed && !isAllowedBySymbol)
                    {
                        (this.Chart?.MainCashItemSeries.CashItem as DomSurfaceCashItem)?.ClearCache();
                        this.Chart?.RefreshChart(false);

                        Core.Instance.Licences.OnLicenceCheckError(@"Your licence does not allow DOM surface", string.Empty);
                    }
                }

                this.lastCheckTime = Core.Instance.TimeUtils.DateTimeUtcNow;
            }

            // this fix is needed to avoid comboBox reset, because of every native control call(when it's visible) 'ValueChanged' before OnAsyncTimer 100ms
            if (this.coloringModeComboItem != null
                && this.coloringModeComboItem.SelectedItem != null
                && (TradesOrderFlowLevel2ColoringMode)this.coloringModeComboItem.SelectedItem.Value != this.tradesOrderFlowRenderer.TradesOrderFlowRendererSettings.Level2ColoringMode)
            {
                this.coloringModeComboItem.SelectedItem = this.coloringModeComboItem.Items.FirstOrDefault(c => c.Value.Equals((int)this.tradesOrderFlowRenderer.TradesOrderFlowRendererSettings.Level2ColoringMode));
                this.topToolBarRenderer.BGisDirty();
            }
        }

        /// <summary>
        /// Static, so every panel instance subscribes to the same event; AsyncTimer raises it with
        /// no arguments and does nothing when there are no subscribers.
        /// </summary>
        private static event Action OnTimerTick;

        private static void AsyncTimer(object sender)
        {
            OnTimerTick?.Invoke();
        }

        /// <summary>
        /// Values are the enum members cast to int, matching how the combo selection is compared
        /// and cast back.
        /// </summary>
        private List<ComboItem> GetColoringModeItems()
        {
            return new List<ComboItem>
            {
                new ComboItem(loc._("Monochrome"), (int)TradesOrderFlowLevel2ColoringMode.Monochrome),
                new ComboItem(loc._("Bichrome"), (int)TradesOrderFlowLevel2ColoringMode.Bichrome),
                new ComboItem(loc._("Heatmap"), (int)TradesOrderFlowLevel2ColoringMode.Heatmap),
            };
        }

        /// <summary>
        /// Autocentering for ISupportAutocentering moves the chart through ToBegin, and only when a
        /// chart exists.
        /// </summary>
        public void Autocenter()
        {
            if (this.chart != null)
            {
                this.chart.ToBegin();
            }
        }

        /// <summary>
        /// Does nothing until a DOM surface history is attached; Chart_OnReplaceCacheItemSeries
        /// calls it again for each new series.
        /// </summary>
        private void UpdateHistoryFromTime()
        {
            var history = this.chart?.MainCashItemSeries?.CashItem?.historicalData as DomSurfaceHistoricalData;
            if (history == null)
            {
                return;
            }

            // A zero depth gives default DateTime as the start; otherwise the start is now minus
            // the depth, so a 30-minute depth at 12:00 UTC gives 11:30 UTC.
            history.HistoryFromTime = this.HistoryDepth == default ? default : Core.Instance.TimeUtils.DateTimeUtcNow - this.HistoryDepth;
        }


        public static CustomHotkeysContainer CustomHotkeysContainer { get; set; }

        /// <summary>
        /// Loaded once from the platform hotkeys under the DOM surface key and shared by all
        /// instances.
        /// </summary>
        public static List<Hotkey> Hotkeys { get; } = NativeTradingPlatformHotkeys.GetHotkeys("ChartPanel_DOMSurface");

        public static Dictionary<Symbol, IList<SettingItem>> SettingsForSymbolCache { get; set; } = new(); // as ChartPanel's (never made: closing the panel or changing its symbol failed)

        /// <summary>
        /// Points the base class at this panel type's own static per-symbol settings cache, shared
        /// by every DOM surface panel.
        /// </summary>
        protected override Dictionary<Symbol, IList<SettingItem>> SettingsForSymbolCacheActive => SettingsForSymbolCache;

        /// <summary>
        /// Uses the same match as the combo selection lookups in Initialize and OnAsyncTimer,
        /// comparing an item's value with the current mode as an int.
        /// </summary>
        private bool IsCurrentColoringModeItem(ComboItem c)
        {
            return c.Value.Equals((int)this.tradesOrderFlowRenderer.TradesOrderFlowRendererSettings.Level2ColoringMode);
        }
    }
}
