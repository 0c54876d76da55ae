/*
 * Loads the trade history of the selected account for a chosen date range, then replays the trades
 * of one chosen asset into a running summary that feeds a statistics table and a balance, returns
 * and drawdown chart. A load goes from PopulateAccountPerformance (cancel the previous load, clear
 * the views, fetch on a background task) to PopulateAssets (rebuild the asset list) to
 * AssetCombobox_ValueChanged (push that asset's trades, oldest first, into the buffered processor,
 * whose callback AddNewTrade updates the summary and the chart series). A hosted trades panel gets
 * the same loaded list and sits in a second tab beside the statistics table. Live trades from Core
 * join the loaded list and the processor, and AddNewTrade only raises a flag, so OnAsyncTimer
 * repaints at most once per tick. Initialize must run before Populate, Settings or any handler,
 * because it creates every control and collection they use.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Exporting;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking.EventArgs;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking.Models.Scopes;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using TradingPlatform.PresentationLayer.Renderers;
using TradingPlatform.PresentationLayer.Renderers.AccountPerformanceChart;
using TradingPlatform.PresentationLayer.Renderers.Table;
using TradingPlatform.PresentationLayer.Renderers.Toolbar;

namespace AccountPerformancePanel
{
    /// <summary>
    /// Panel plugin that can be linked to other panels through the account scope only, as
    /// Initialize registers it.
    /// </summary>
    public sealed class AccountPerformancePanel : Plugin, ILinkable
    {
        /// <summary>
        /// Fallback chart-row factor: ReinitializeGridStructure gives the chart row a size of 100 ×
        /// factor, cast to int, and uses this value when no saved or valid factor is passed.
        /// </summary>
        private const double HKOEF_SPLITTER_DEFAULT = 2.3;

        /// <summary>
        /// Height of the tab strip. The statistics table and the hosted plugins share its grid row,
        /// so their top margins add this height to start below the tabs.
        /// </summary>
        private const int TAB_PANEL_HEIGHT_PX = 22;

        private const int TABLE_HEIGHT_PX = 250;

        /// <summary>
        /// Row limit for the hosted trades panel, forwarded through MaxTradesCount. The settings
        /// editor bounds it to 10..1,000,000.
        /// </summary>
        private int maxTradesCount = 10000;

        /// <summary>
        /// Backing value for ShowReturns. Initialize applies it to the chart once the chart exists,
        /// and each later set applies it again.
        /// </summary>
        private bool showReturns = true;

        private bool showDrawdowns = true;

        /// <summary>
        /// Raw group values of the statistics rows. StatisticTable_FormatGroup turns each into a
        /// localized title and shows any other value unchanged.
        /// </summary>
        private const string METRICS_TABLE_GROUP = "#10.Metrics";
        private const string TOTAL_TABLE_GROUP = "#20.Total";
        private const string WIN_TABLE_GROUP = "#30.Win";
        private const string LOSS_TABLE_GROUP = "#40.Loss";

        /// <summary>
        /// Running aggregate for the selected asset. ClearViews replaces it with a new instance,
        /// AddNewTrade feeds it, and every statistics row holds a reference to it, so the rows have
        /// to be re-added after each replacement. It is null until ClearViews first runs.
        /// </summary>
        private TradesSummary tradesSummary;

        /// <summary>
        /// Sign colors for the statistics cells, assigned in OnThemeChanged and applied by
        /// ColorStatisticsCells.
        /// </summary>
        private Color positiveCellForeColor;

        private Color negativeCellForeColor;

        private Color defaultCellForeColor;

        /// <summary>
        /// Runs AddNewTrade for every pushed trade. Trades come from the live TradeAdded feed and
        /// from the replay in AssetCombobox_ValueChanged. ClearViews resets it, and Dispose stops
        /// it and sets it to null.
        /// </summary>
        private TradeBufferedProcessor tradeProcessor;

        /// <summary>
        /// Current date range. It is replaced by the range combo box, by Populate arguments and by
        /// restored settings, and Update is called on it before each load reads From and To.
        /// </summary>
        private DateTimeRange range;
        /// <summary>
        /// One source per load. Each new load cancels and disposes the previous one, so an older
        /// background load sees cancellation at its next check.
        /// </summary>
        private CancellationTokenSource populateTableCancelationTokenSource;
        /// <summary>
        /// Serializes the final cancellation check and the fill step of overlapping loads.
        /// </summary>
        private readonly object populateLocker = new();
        private ToolbarRendererComboBoxItem rangeController;
        /// <summary>
        /// Created in Initialize. Progress&lt;T&gt; runs its callback on the synchronization
        /// context captured there, so background loads can report into the toolbar label.
        /// </summary>
        private IProgress<string> progress;
        private ToolBarRendererLabelItem processingTextToolbarItem;
        private ToolBarRendererButtonItem customFromDateButton;
        private ToolBarRendererButtonItem customToDateButton;
        private ToolBarRendererButtonItem loadTradesButton;
        private ToolbarRendererComboBoxItem assetCombobox;
        /// <summary>
        /// Holds the data series the chart draws; Initialize hands its formatted series to the
        /// chart. It is cleared in ClearViews and seeded and extended by AddNewTrade.
        /// </summary>
        private global::AccountPerformancePanel.Business.ChartSeriesManager chartDataSeriesManager;
        private ToolBarRenderer toolBarRenderer;
        private GroupPanelTabsRenderer tabsToolBarRenderer;
        private ToolBarRendererAccountItem accountToolbarItem;
        private AccountPerformanceChart chartRenderer;
        /// <summary>
        /// Plugins hosted inside this panel, one tab each. PopulatePlugin adds to it, and it is
        /// created in Initialize before the trades panel is requested, so the callback can add to
        /// it.
        /// </summary>
        private List<IPlugin> childPlugins;
        private Table statisticTable;

        private INativeControl horizontalSplitter;
        /// <summary>
        /// Set by AddNewTrade and cleared by OnAsyncTimer, so any burst of processed trades causes
        /// a single table and chart refresh.
        /// </summary>
        private bool needUpdateGUI;
        /// <summary>
        /// Every trade of the current account and range across all assets. Live trades are appended
        /// to it, and it stays null until the first load completes, so AssetCombobox_ValueChanged
        /// has nothing to replay before then.
        /// </summary>
        private List<Trade> loadedTrades;
        /// <summary>
        /// Created in Initialize, given text in Localize and collected by ExportDataItem.
        /// </summary>
        private NativeMenuItem exportChartMenuItem;
        private NativeMenuItem exportStatisticsMenuItem;
        private NativeMenuItem exportTradesMenuItem;

        /// <summary>
        /// Registration data for the plugin catalog: information group, manual creation allowed
        /// through the custom property, and the symbol and account kept when saved to a template.
        /// </summary>
        public static PluginInfo GetInfo()
        {
            return new PluginInfo
            {
                Name = "AccountPerformancePanel",
                Title = loc.key("Account performance"),
                Group = PluginGroup.Information,
                ShortName = "Prf",
                SortIndex = 10,

                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Panel)
                {
                    BrowserUsageType = BrowserUsageType.Forbidden
                },
                CustomProperties = new Dictionary<string, object>
                {
                    { "ALLOW_MANUAL_CREATION", true }
                },
                AllowSaveSymbolAndAccountToTemplate = true
            };
        }

        /// <summary>
        /// The getter reads the toolbar selection, so it is null before Initialize. The setter also
        /// sets the chart's PnL precision from the account currency and uses 2 decimals when there
        /// is no account or currency.
        /// </summary>
        public override Account CurrentAccount
        {
            get => accountToolbarItem?.SelectedAccount;
            set
            {
                if (accountToolbarItem != null)
                {
                    accountToolbarItem.SelectedAccount = value;
                }

                if (chartRenderer != null)
                {
                    if (value != null && value.AccountCurrency != null)
                    {
                        chartRenderer.PnLPrecision = value.AccountCurrency.Precision;
                    }
                    else
                    {
                        chartRenderer.PnLPrecision = 2; // fallback
                    }
                }
            }
        }

        /// <summary>
        /// Exposes the toolbar built in Initialize; it is null before then.
        /// </summary>
        protected override ToolBarRenderer TopToolBar => toolBarRenderer;

        /// <summary>
        /// Setting the value reaches the trades table only if the child trades panel is already
        /// hosted. Otherwise the value is only stored.
        /// </summary>
        private int MaxTradesCount
        {
            get => maxTradesCount;
            set
            {
                maxTradesCount = value;
                if (TradesPanel != null)
                {
                    TradesPanel.Table.RowsLimit = value;
                }
            }
        }

        /// <summary>
        /// Builds a new parent menu on each read and adds only the export items already created, so
        /// before Initialize the submenu is empty.
        /// </summary>
        protected override NativeMenuItem ExportDataItem
        {
            get
            {
                var exportDataItem = new NativeMenuItem
                {
                    Text = loc._("Export Data"),
                    Items = new List<NativeMenuItem>()
                };

                if (exportChartMenuItem != null)
                {
                    exportDataItem.Items.Add(exportChartMenuItem);
                }

                if (exportStatisticsMenuItem != null)
                {
                    exportDataItem.Items.Add(exportStatisticsMenuItem);
                }

                if (exportTradesMenuItem != null)
                {
                    exportDataItem.Items.Add(exportTradesMenuItem);
                }

                return exportDataItem;
            }
        }


        /// <summary>
        /// Setting the flag also shows or hides the returns window when the chart exists.
        /// </summary>
        public bool ShowReturns
        {
            get => showReturns;
            set
            {
                showReturns = value;
                this.chartRenderer?.SetReturnsWindowVisible(value);
            }
        }

        /// <summary>
        /// Setting the flag also shows or hides the drawdowns window when the chart exists.
        /// </summary>
        public bool ShowDrawdowns
        {
            get => showDrawdowns;
            set
            {
                showDrawdowns = value;
                this.chartRenderer?.SetDrawdownsWindowVisible(value);
            }
        }

        /// <summary>
        /// Looks up the hosted trades panel by plugin name on each access. It is null until the
        /// open-plugin callback has added the panel, or if that plugin is not a TablePlugin.
        /// </summary>
        private TablePlugin TradesPanel => childPlugins.FirstOrDefault(p => p.PluginInfo.Name == "TradesPanelExternalSource") as TablePlugin;
        /// <summary>
        /// Two units wide and three units tall.
        /// </summary>
        public override Size DefaultSize => new Size(UnitSize.Width * 2, UnitSize.Height * 3);
        /// <summary>
        /// Builds the whole panel. The order matters: progress and range exist before any load, the
        /// grid exists before controls are placed in it, childPlugins exists before the trades
        /// panel callback can add to it, and the TradeAdded subscription comes last, after the
        /// processor has started.
        /// </summary>
        public override void Initialize()
        {
            base.Initialize();

            // Reports that arrive before the label exists are dropped. Otherwise the text changes
            // and the toolbar is marked dirty so it repaints.
            progress = new Progress<string>(e =>
            {
                if (processingTextToolbarItem == null) return;

                processingTextToolbarItem.Text = e;
                toolBarRenderer?.BGisDirty();
            });

            // Starts on the first entry of AllowedRanges.
            range = AllowedRanges().Values.First();

            ReinitializeGridStructure();

            AllowDataExport = true;

            exportChartMenuItem = new NativeMenuItem()
            {
                Action = OnExportChart
            };
            exportStatisticsMenuItem = new NativeMenuItem()
            {
                Action = OnExportStatistics
            };
            exportTradesMenuItem = new NativeMenuItem()
            {
                Action = OnExportTrades
            };

            // Every trade pushed into the processor ends in AddNewTrade. Start is called here
            // once, and Stop is called only in Dispose.
            tradeProcessor = new TradeBufferedProcessor
            {
                Processor = AddNewTrade
            };
            tradeProcessor.Start();

            this.childPlugins = new List<IPlugin>();
            chartDataSeriesManager = new global::AccountPerformancePanel.Business.ChartSeriesManager();

            toolBarRenderer = new ToolBarRenderer(Window);
            toolBarRenderer.Initialize();
            toolBarRenderer.Padding = new NativeThickness(5, 5, 0, 0);

            // Changing the account starts a new load through AccountToolbarItem_ValueChanged.
            toolBarRenderer.AddItem(this.accountToolbarItem = new ToolBarRendererAccountItem { Owner = this, Padding = 5 });
            this.accountToolbarItem.ValueChanged += this.AccountToolbarItem_ValueChanged;

            // Each combo item shows the range name and carries its DateTimeRange as the value;
            // RangeController_ValueChanged reads that value back.
            toolBarRenderer.AddItem(rangeController = new ToolbarRendererComboBoxItem { Width = 95, Height = 20, TextCorrectionY = -2, Padding = 5 });
            rangeController.ValueChanged += RangeController_ValueChanged;

            var rangeControllerItems = new List<ComboItem>();

            foreach (var r in AllowedRanges())
            {
                var comboItem = new ComboItem(r.Key, r.Value);
                rangeControllerItems.Add(comboItem);
            }

            rangeController.Items = rangeControllerItems;

            // The From, To and Load buttons start hidden. RangeController_ValueChanged shows them
            // only while the Custom range is selected.
            toolBarRenderer.AddItem(customFromDateButton = new ToolBarRendererButtonItem { Width = 95, Height = 20, TextCorrectionY = -2, Padding = 5, ContentType = ToolBarRendererButtonItemContentType.Text, FontBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.PrimaryTextColor), Visible = false });
            customFromDateButton.OnMouseClick += FromDateButton_OnMouseClick;

            toolBarRenderer.AddItem(customToDateButton = new ToolBarRendererButtonItem { Width = 95, Height = 20, TextCorrectionY = -2, Padding = 5, ContentType = ToolBarRendererButtonItemContentType.Text, FontBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.PrimaryTextColor), Visible = false });
            customToDateButton.OnMouseClick += ToDateButton_OnMouseClick;

            toolBarRenderer.AddItem(loadTradesButton = new ToolBarRendererButtonItem { Width = 95, Height = 20, TextCorrectionY = -2, Padding = 5, ContentType = ToolBarRendererButtonItemContentType.Text, FontBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.PrimaryTextColor), Text = loc._("Load").ToUpper(), Visible = false });
            loadTradesButton.OnMouseClick += LoadTradesButton_OnMouseClick;

            // Lists the assets found in the loaded trades. PopulateAssets fills it and shows it
            // only when there is more than one asset.
            toolBarRenderer.AddItem(assetCombobox = new ToolbarRendererComboBoxItem { Width = 95, Height = 20, TextCorrectionY = -2, Padding = 5 });
            assetCombobox.ValueChanged += AssetCombobox_ValueChanged;

            // Right-aligned status label that receives every progress report.
            toolBarRenderer.AddItem(processingTextToolbarItem = new ToolBarRendererLabelItem { Height = 16, HorizontalAligment = ToolBarRendererBaseItemHorizontalAligment.Right, ForeColor = Color.FromArgb(50, 219, 135), Padding = 5 });

            // Tab strip switching row 3 between the statistics table and the hosted plugins. Tabs
            // cannot be moved.
            tabsToolBarRenderer = new GroupPanelTabsRenderer(Window);
            tabsToolBarRenderer.Initialize();
            tabsToolBarRenderer.AllowMovingTabs = false;

            // Sorting, filtering, header menu and column reordering are turned off, so rows stay
            // where PopulateStatisticTableRows and the grouping put them, which
            // ColorStatisticsCells depends on.
            statisticTable = new Table(Window);
            statisticTable.Initialize(new AccountPerformanceTableItem(), null);
            statisticTable.FormatGroup += this.StatisticTable_FormatGroup;
            statisticTable.SortIndex = 5;
            statisticTable.GroupIndex = 4;
            statisticTable.AllowSorting = false;
            statisticTable.AllowFilter = false;
            statisticTable.AllowHeaderContextMenu = false;
            statisticTable.DefaultExpandGroupRow = true;
            statisticTable.AllowColumnsReordering = false;
            statisticTable.TextColor = defaultCellForeColor;


            // The statistics tab starts selected; hosted plugins get unselected tabs and hidden
            // windows.
            var tabItem = CreateTabItem("Statistics", statisticTable, true);

            tabsToolBarRenderer.AddItem(tabItem);

            var createPluginInitialInfo = new CreatePluginInitialInfo
            {
                Bounds = new Rectangle(100, -3000, 165, 200)
            };
            // Asks the application to open the trades panel. The callback hosts it as a hidden tab
            // whose rows are filtered by IsAllowedTradingObject, so it shows only trades of the
            // current account.
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
            {
                Name = "TradesPanelExternalSource",
                CreatePluginInitialInfo = createPluginInitialInfo,
                CommandCallback = (plugin) =>
                {
                    PopulatePlugin(plugin, false, IsAllowedTradingObject);
                }

            });

            // The chart draws the series manager's formatted series. The visibility calls apply
            // whatever ShowReturns and ShowDrawdowns hold at this point.
            chartRenderer = new AccountPerformanceChart(Window, chartDataSeriesManager.ChartFormattedValuesSeries);
            chartRenderer.OnThemeChanged();
            chartRenderer.SetReturnsWindowVisible(ShowReturns);
            chartRenderer.SetDrawdownsWindowVisible(ShowDrawdowns);

            chartRenderer.ContextMenuReady += ShowContextMenu;

            // Splitter in grid row 2, between the chart in row 1 and the tabbed area in row 3.
            horizontalSplitter = this.Window.CreateSplitterControl(NativeSplitterType.Horizontal);
            horizontalSplitter.Layout.Row = 2;
            horizontalSplitter.Layout.Column = 0;
            horizontalSplitter.Layout.Margin = new NativeThickness(3, 0, 3, 0);

            // Linking is limited to the account scope. AccountToolbarItem_ValueChanged publishes
            // on it, and the LinkingState members read from this service.
            RegisterService<LinkingPluginService>(s => s.AllowedScopes = new[] { LinkingScope.Account });

            // Subscribed last, so live trades only arrive once everything they touch exists.
            // Dispose removes the handler.
            Core.Instance.TradeAdded += OnTradeAdded;
        }

        /// <summary>
        /// Places each part in its grid row. The toolbar collapses to height 0 when hidden. Row 3
        /// is shared by the tab strip, the statistics table and every hosted plugin, so each uses a
        /// top margin to clear the tabs.
        /// </summary>
        protected override void OnLayoutUpdated()
        {
            base.OnLayoutUpdated();

            if (toolBarRenderer != null)
            {
                toolBarRenderer.Layout.Margin = NonClientMargin;
                toolBarRenderer.Layout.VerticalAlignment = NativeVerticalAlignment.Top;
                toolBarRenderer.Layout.Height = ShowToolBar ? 30 : 0;
            }

            if (tabsToolBarRenderer != null)
            { 
                NonClientMargin.AddTop(ShowToolBar ? 30 : 0).Bottom = 250;
                tabsToolBarRenderer.Layout.Margin = new NativeThickness(3, 3, 3, 0);
                tabsToolBarRenderer.Layout.VerticalAlignment = NativeVerticalAlignment.Top;
                tabsToolBarRenderer.Layout.Height = TAB_PANEL_HEIGHT_PX;
                tabsToolBarRenderer.Layout.Row = 3;
            }

            if (statisticTable != null)
            {
                statisticTable.Layout.Row = 3;
                // The top margin is 3 + 22 = 25: the tab strip's own top margin of 3 plus its
                // height, so the table starts right under the tabs.
                statisticTable.Layout.Margin = new NativeThickness(3, 3 + TAB_PANEL_HEIGHT_PX, 3, 3);
            }

            if(chartRenderer != null)
            { 
                chartRenderer.Layout.Margin = new NativeThickness(3, 0, 3, 3);
                chartRenderer.Layout.Row = 1;
            }

            // Runs for each hosted plugin, including ones added later, because PopulatePlugin
            // calls this method again.
            for (var i = 0; i < childPlugins.Count; i++)
            {
                childPlugins[i].Window.Layout.Margin = new NativeThickness(3, TAB_PANEL_HEIGHT_PX, 3, 3);
                childPlugins[i].Window.Layout.Row = 3;
            }
        }


        /// <summary>
        /// Runs only once launch has completed or during a refresh. It applies an optional range
        /// and account from the arguments, syncs the range combo box, and then makes sure a load
        /// happens.
        /// </summary>
        public override void Populate(PluginParameters args = null)
        {
            base.Populate();

            if (PluginState != PluginState.LaunchCompleted && PluginState != PluginState.Refresh) return;

            var newRange = args?.GetParam("range") as DateTimeRange;
            if (newRange != null)
            {
                // Copied, so later changes to the caller's object do not reach this panel.
                range = new DateTimeRange(newRange);
            }

            // Custom is the last entry of AllowedRanges. Storing the range in that item lets the
            // lookup below find and select it.
            if(range.RangeType == DateTimeRangeType.Custom)
            {
                rangeController.Items.Last().Value = range;
            }

            // Falls back to the first item when no item value matches the current range.
            rangeController.SelectedItem = rangeController.Items.FirstOrDefault(it => (DateTimeRange)it.Value == range) ?? rangeController.Items.FirstOrDefault();

            // The first two branches only change the toolbar selection. The last branch reloads
            // directly because the account stays the same.
            var account = args?.GetParam("ACCOUNT") as Account;
            if (account != null)
            {
                accountToolbarItem.SelectedAccount = account;
            }
            else if (CurrentAccount == null)
            {
                accountToolbarItem.SelectedAccount = Core.Instance.Accounts.FirstOrDefault();
            }
            else
            {
                PopulateAccountPerformance();
            }
        }

        /// <summary>
        /// Saves the chart-to-table height ratio, range, trade limit, chart flags and both child
        /// tables' settings. All except MaxTradesCount and the two flags are hidden from the
        /// editor.
        /// </summary>
        public override IList<SettingItem> Settings
        {
            get
            {
                var settings = base.Settings;

                // Ratio of chart height to the combined table and tab strip height. For example,
                // 460 / (178 + 22) = 2.3. The setter passes it back to ReinitializeGridStructure.
                double hKoef = (double) chartRenderer.Layout.Height/(statisticTable.Bounds.Height + tabsToolBarRenderer.Bounds.Height);

                settings.Add(new SettingItemDouble("hKoef", hKoef) { VisibilityMode = VisibilityMode.Hidden });

                settings.Add(new SettingItemRangeSelector("Range", range) { VisibilityMode = VisibilityMode.Hidden });
                settings.Add(new SettingItemInteger("MaxTradesCount", MaxTradesCount) { Text = loc._("Max trades count (Trades panel)"), Increment = 1, Minimum = 10, Maximum = 1000000 });

                // Settings section
                settings.Add(new SettingItemBoolean("ShowReturns", this.ShowReturns)
                {
                    Text = loc._("Show returns")
                });

                settings.Add(new SettingItemBoolean("ShowDrawdowns", this.ShowDrawdowns)
                {
                    Text = loc._("Show drawdowns")
                });

                // If a child table is missing, for example when TradesPanel is still null, reading
                // its settings throws and the group is simply left out.
                try
                {
                    settings.Add(new SettingItemGroup("StatisticPanel", statisticTable.Settings) { VisibilityMode = VisibilityMode.Hidden });
                }
                catch { }

                try
                {
                    settings.Add(new SettingItemGroup("TradesPanel", TradesPanel.Settings) { VisibilityMode = VisibilityMode.Hidden });
                }
                catch { }

                return settings;
            }

            // Restores the grid ratio first and logs any failure. It then applies range, flags,
            // trade limit and the child table settings.
            set
            {
                base.Settings = value;
                
                try
                {
                    if (value.GetItemByName("hKoef") is SettingItemDouble hKoefSetting)
                    {
                        ReinitializeGridStructure((double)hKoefSetting.Value);
                    }
                }
                catch (Exception ex)
                {
                    Core.Instance.Loggers.Log(ex);
                }

                var settings = new SettingsHolder(value);
                // Assigned without reloading. The combo box catches up with it in the next
                // Populate.
                if (settings.TryGetValue("Range", out var rangeSetting))
                {
                    if (rangeSetting.Value is DateTimeRange newRange)
                    {
                        range = newRange;
                    }
                }


                if (value.GetItemByName("ShowReturns") is SettingItemBoolean showReturnsSetting)
                {
                    ShowReturns = (bool)showReturnsSetting.Value;
                }

                if (value.GetItemByName("ShowDrawdowns") is SettingItemBoolean showDrawdownsSetting)
                {
                    ShowDrawdowns = (bool)showDrawdownsSetting.Value;
                }

                if (value.GetItemByName("MaxTradesCount") is SettingItemInteger maxTradesCountSetting)
                {
                    MaxTradesCount = (int)maxTradesCountSetting.Value;
                }

                if (value.GetItemByName("TradesPanel") is SettingItemGroup tradesPanel && tradesPanel.Value is IList<SettingItem> tradesPanelSettings)
                {
                    TradesPanel.Settings = tradesPanelSettings;
                }

                if (value.GetItemByName("StatisticPanel") is SettingItemGroup statisticPanel && statisticPanel.Value is IList<SettingItem> statisticTableSettings)
                {
                    statisticTable.Settings = statisticTableSettings;
                }
            }
        }

        /// <summary>
        /// Stopping the processor and setting it to null turns the Push in OnTradeAdded into a
        /// no-op. The handlers on Core, the toolbar, the chart and the child titles are removed
        /// before each hosted plugin is disposed.
        /// </summary>
        public override void Dispose()
        {
            base.Dispose();
            if (this.tradeProcessor != null)
            {
                this.tradeProcessor.Stop();
                this.tradeProcessor = null;
            }
            Core.Instance.TradeAdded -= OnTradeAdded;

            if (this.accountToolbarItem != null)
            {
                this.accountToolbarItem.ValueChanged -= this.AccountToolbarItem_ValueChanged;
            }

            if (this.chartRenderer != null)
            {
                this.chartRenderer.ContextMenuReady -= ShowContextMenu;
            }

            if (childPlugins != null)
            {
                for (int i = 0; i < childPlugins.Count; i++)
                {
                    if (childPlugins[i] is Plugin plugin)
                    {
                        plugin.OnTitleChanged -= Plugin_OnTitleChanged;
                    }
                    childPlugins[i].Dispose();
                }
            }
        }

        /// <summary>
        /// Each text is guarded, so parts not created yet are skipped.
        /// </summary>
        public override void Localize()
        {
            base.Localize();
            if (chartRenderer != null)
            {
                chartRenderer.NoDataMessage = loc._("No trades data yet");
                chartRenderer.NoDataDescription = loc._("No trades are available\r\nfor the selected account");
            }

            if (exportChartMenuItem != null)
            {
                exportChartMenuItem.Text = loc._("Export chart");
            }

            if (exportStatisticsMenuItem != null)
            {
                exportStatisticsMenuItem.Text = loc._("Export statistics");
            }

            if (exportTradesMenuItem != null)
            {
                exportTradesMenuItem.Text = loc._("Export trades");
            }
        }


        /// <summary>
        /// Builds a new dictionary on each call, so the Custom default always covers the last seven
        /// days up to the current UTC time. Insertion order gives the combo order and the
        /// Initialize default, and Custom must stay last because Populate writes into the last
        /// combo item.
        /// </summary>
        private static Dictionary<string, DateTimeRange> AllowedRanges()
        {
            return new()
            {
                ["Today"] = new DateTimeRange(Period.DAY1, DateTimeRangeType.Relative),
                ["Yesterday"] = new DateTimeRange(Period.DAY1, Period.DAY1, DateTimeRangeType.Relative),
                ["Last 7 Days"] = new DateTimeRange(Period.WEEK1, DateTimeRangeType.Actual),
                ["This Month"] = new DateTimeRange(Period.MONTH1, DateTimeRangeType.Relative),
                ["Last Month"] = new DateTimeRange(Period.MONTH1, DateTimeRangeType.Actual),
                ["Custom"] = new DateTimeRange(DateTime.UtcNow.AddDays(-7), DateTime.UtcNow),
            };
        }

        /// <summary>
        /// Selects only the clicked tab and shows only the content in its Tag, which is a hosted
        /// plugin window or the statistics table. Every other tab's content is hidden.
        /// </summary>
        private void TabItem_OnMouseClick(ToolBarRendererBaseItem obj)
        {
            foreach (var item in tabsToolBarRenderer.Items)
            {
                var toolbar = item as ToolBarRendererGroupPanelItem;
                if (toolbar != null)
                {
                    toolbar.Selected = item.Equals(obj);
                    if (toolbar.Tag is Plugin plugin)
                    {
                        plugin.Window.Layout.Visible = toolbar.Selected;
                    }

                    if (toolbar.Tag is Table table)
                    {
                        table.Layout.Visible = toolbar.Selected;
                    }
                }
            }
        }

        /// <summary>
        /// Reloads for the new account, refreshes the title and publishes the account to linked
        /// panels, in that order.
        /// </summary>
        private void AccountToolbarItem_ValueChanged()
        {
            this.PopulateAccountPerformance();            
            UpdateTitle();
            this.PublishLinking(LinkingScope.Account, this.CurrentAccount);
        }

        /// <summary>
        /// Drops trades of other accounts. An accepted trade joins the full loaded list, all assets
        /// included, and goes to the processor, where AddNewTrade drops trades of other assets.
        /// While loadedTrades is null the trade is only pushed.
        /// </summary>
        private void OnTradeAdded(Trade obj)
        {
            if (!IsAllowedTradingObject(obj))
            {
                return;
            }

            loadedTrades?.Add(obj);            
            tradeProcessor?.Push(obj);
        }

        /// <summary>
        /// Colors cells 1 to 3 of the second table row by sign: green above zero, red below,
        /// neutral at zero. Cells whose value is not a double keep their color. A table with fewer
        /// rows or cells throws, and the error is logged.
        /// </summary>
        private void ColorStatisticsCells()
        {
            try
            {
                for (var i = 1; i <= 3; i++)
                {
                    var cell = statisticTable.RowsArray[1].cells[i];

                    if (cell.Value is double value)
                    {
                        if (value > 0)
                        {
                            cell.ForeColor = positiveCellForeColor;
                        }
                        else if (value < 0)
                        {
                            cell.ForeColor = negativeCellForeColor;
                        }
                        else
                        {
                            cell.ForeColor = defaultCellForeColor;
                        }
                    }
                }
            }
            catch (Exception e)
            {
                Core.Instance.Loggers.Log(e);
            }
        }

        /// <summary>
        /// Starts a new load and cancels any running one. Range bounds, account and token are
        /// captured before the task starts, so later changes do not affect this load. Child plugins
        /// get the range right away, before the trades arrive.
        /// </summary>
        private void PopulateAccountPerformance()
        {
            if(populateTableCancelationTokenSource != null)
            {
                populateTableCancelationTokenSource.Cancel();
                populateTableCancelationTokenSource.Dispose();
            }
            populateTableCancelationTokenSource = new CancellationTokenSource();

            range.Update();
            var from = range.From;
            var to = range.To;
            var token = populateTableCancelationTokenSource.Token;

            var account = CurrentAccount;

            foreach (var childPlugin in childPlugins)
            {
                if (childPlugin is Plugin p)
                {
                    p.Populate(new PluginParameters("range", this.range));
                }
            }

            // Passing the token to StartNew means a load cancelled before it starts never runs.
            // ClearViews runs inside the task, so views are reset even when the account is missing
            // or fake.
            var populateTableTask = Task.Factory.StartNew(() =>
            {
                ClearViews();

                if (account == null || account.State == BusinessObjectState.Fake)
                {
                    return;
                }

                if (token.IsCancellationRequested)
                {
                    return;
                }

                // Turns the fractional loading progress into a percentage text, for example 0.42
                // becomes "Trades loading: 42%".
                var tradesLoadingProgress = new Progress<float>(fe =>
                {
                    progress.Report($"Trades loading: {fe:P0}");
                });

                // Where is deferred, so IsAllowedTradingObject runs only when ToList enumerates
                // inside the lock. It checks against the account selected at that moment.
                var trades = Core.Instance.GetTrades(new TradesHistoryRequestParameters
                {
                    From = from,
                    To = to,
                    CancellationToken = token,
                    Progress = tradesLoadingProgress
                }, account.ConnectionId).Where(IsAllowedTradingObject);

                // A load that was cancelled while GetTrades was running stops here. It then
                // neither replaces loadedTrades nor repopulates.
                // The check and the fill run under one lock, so a load cancelled meanwhile does not
                // replay its trades beside the latest one (each replay clears the views first).
                lock (populateLocker)
                {
                    if (token.IsCancellationRequested)
                    {
                        return;
                    }

                    // Materialized once. The trades panel and PopulateAssets share this list, and
                    // OnTradeAdded appends to it.
                    loadedTrades = trades.ToList();

                    TradesPanel?.Populate(new PluginParameters("PARAMETER", loadedTrades));

                    this.PopulateAssets();
                }
            }, token);
        }

        /// <summary>
        /// Rebuilds the asset combo from the loaded trades and keeps the previous asset selected
        /// when it is still present. Net PnL's asset is preferred over gross PnL's, trades with
        /// neither are skipped, and duplicates by Id keep their first occurrence.
        /// </summary>
        private void PopulateAssets()
        {
            progress.Report("Process trades");
            var assets = this.loadedTrades
                .Select(t => t.NetPnl?.Asset ?? t.GrossPnl?.Asset)
                .Where(a => a != null)
                .GroupBy(a => a.Id)
                .Select(g => g.First())
                .ToArray();

            // The previous selection is remembered by asset Id, because the new list holds new
            // ComboItem objects.
            var selectedAssetId = this.assetCombobox.SelectedItem?.Value as string;
            ComboItem selectedAssetComboItem = null;
            var items = new List<ComboItem>();
            foreach (var asset in assets)
            {
                var comboItem = new ComboItem(asset.Name, asset.Id);
                items.Add(comboItem);
                if (asset.Id == selectedAssetId)
                {
                    selectedAssetComboItem = comboItem;
                }
            }
            this.assetCombobox.Items = items;

            // With one asset or none there is nothing to choose, so the combo box is hidden.
            this.assetCombobox.Visible = this.assetCombobox.Items.Count > 1;
            // When the remembered asset is still present, the replay handler is called directly
            // without reassigning the selection. Otherwise the selection falls to the remembered
            // item or the first one, which is null when there are no assets.
            if(selectedAssetComboItem != null && assetCombobox.SelectedItem != selectedAssetComboItem)
            {
                this.AssetCombobox_ValueChanged();
            }
            else
            {
                this.assetCombobox.SelectedItem = selectedAssetComboItem ?? this.assetCombobox.Items.FirstOrDefault();
            }
        }

        /// <summary>
        /// Called by the processor for each trade. It drops trades of other assets, adds the trade
        /// to the summary and appends a chart point with the new balance, returns and drawdown. The
        /// GUI refresh is left to OnAsyncTimer.
        /// </summary>
        private void AddNewTrade(Trade obj)
        {
            // With no asset selected yet, for example a first live trade on an account whose
            // history was empty, the asset list is rebuilt instead so an asset can be chosen.
            if (tradesSummary.Asset == null)
            {
                this.PopulateAssets();
                return;
            }
            var assetId = tradesSummary.Asset.Id;
            var tradeAssetId = obj.NetPnl?.Asset.Id ?? obj.GrossPnl?.Asset.Id;
            if (assetId != tradeAssetId)
            {
                return;
            }

            // Before the first point of a series, a zero point at the same time is added, so the
            // balance line starts at 0 instead of at the first trade's result.
            if (!chartDataSeriesManager.IsInitialized)
            {
                chartRenderer.StartBalance = 0;

                chartDataSeriesManager.SetData(
                    utcDatetime: obj.DateTime,
                    balance: 0,
                    returns: 0,
                    drawdown: 0);
            }

            tradesSummary.ProcessTrade(obj);

            chartDataSeriesManager.SetData(
                utcDatetime: obj.DateTime,
                balance: tradesSummary.Total.SumImpact.Value,
                returns: tradesSummary.Retuns,
                drawdown: tradesSummary.Drawdown.Value);

            chartRenderer.MaximalDrawdown = tradesSummary.Drawdown.Max;
            chartRenderer.AverageDrawdown = 0;

            needUpdateGUI = true;
        }

        /// <summary>
        /// Presets load at once. Custom only shows the date buttons with their current dates and
        /// waits for Load. The assigned range is the combo item's own object, so the date pickers'
        /// SetRange calls also change the stored Custom value.
        /// </summary>
        private void RangeController_ValueChanged()
        {
            if (!(rangeController.SelectedItem.Value is DateTimeRange newRange))
            {
                return;
            }

            range = newRange;

            if (newRange.RangeType == DateTimeRangeType.Custom)
            {
                UpdateCustomButtons();
            }
            else
            {
                this.PopulateAccountPerformance();
            }

            this.customFromDateButton.Visible = customToDateButton.Visible = loadTradesButton.Visible = newRange.RangeType == DateTimeRangeType.Custom;
        }

        /// <summary>
        /// Refuses a custom range whose start is after its end and reports an error instead of
        /// loading.
        /// </summary>
        private void LoadTradesButton_OnMouseClick(ToolBarRendererBaseItem obj)
        {
            if (range.From > range.To)
            {
                Application.Instance.Notifications.ShowError("Incorrect dates!");
            }
            else
            {
                this.PopulateAccountPerformance();
            }
        }

        /// <summary>
        /// Opens the date picker under the To button, at the button's bottom-left corner converted
        /// to screen coordinates. The picker starts on the current end date in the selected time
        /// zone.
        /// </summary>
        private void ToDateButton_OnMouseClick(ToolBarRendererBaseItem obj)
        {
            var relativeItemLocation = this.toolBarRenderer.PointToScreen(
                this.customToDateButton.ClientRectangle.Left,
                this.customToDateButton.ClientRectangle.Bottom);

            var parameters = new PluginParameters()
                    .Add("POSITION", relativeItemLocation)
                    .Add("UPDATE_ACTION", new Action<DateTime>(dt =>
                    {
                        if (dt == range.To)
                        {
                            return;
                        }
                        // Moves the end to the last tick of the picked day in the selected time
                        // zone, before converting to UTC, so trades from that whole day are
                        // included.
                        dt = dt.Date.AddDays(1).AddTicks(-1);
                        dt = Core.Instance.TimeUtils.ConvertFromSelectedTimeZoneToUTC(dt);

                        range.SetRange(range.From, dt);
                        UpdateCustomButtons();
                    }))
                    .Add("PARAMETER",
                        Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(range.To).Date);

            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
            {
                Name = "DatePickerPopupPlugin",
                Parameters = parameters
            });
        }

        /// <summary>
        /// Opens the date picker under the From button. The picker starts on the current start date
        /// in the selected time zone.
        /// </summary>
        private void FromDateButton_OnMouseClick(ToolBarRendererBaseItem obj)
        {
            var relativeItemLocation = this.toolBarRenderer.PointToScreen(
                this.customFromDateButton.ClientRectangle.Left,
                this.customFromDateButton.ClientRectangle.Bottom);

            var parameters = new PluginParameters().Add("POSITION", relativeItemLocation)
                .Add("UPDATE_ACTION", new Action<DateTime>(dt =>
                {
                    if (dt == range.To)
                    {
                        return;
                    }

                    // The start becomes midnight of the picked day in the selected time zone,
                    // converted to UTC.
                    dt = Core.Instance.TimeUtils.ConvertFromSelectedTimeZoneToUTC(dt.Date);
                    range.SetRange(dt, range.To);
                    UpdateCustomButtons();
                }))
                .Add("PARAMETER", Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(range.From).Date);

            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
            {
                Name = "DatePickerPopupPlugin",
                Parameters = parameters
            });
        }

        /// <summary>
        /// Replays one asset. It resets the views and summary, binds the summary to the chosen
        /// asset, pushes that asset's loaded trades through the processor in time order so drawdown
        /// and streaks follow the trade sequence, then rebuilds, colors and redraws the table and
        /// chart.
        /// </summary>
        private void AssetCombobox_ValueChanged()
        {
            this.ClearViews();

            if (this.loadedTrades == null)
            {
                return;
            }

            var selectedAssetId = this.assetCombobox.SelectedItem?.Value as string;
            // The asset is looked up among the current connection's assets by the Id stored in the
            // combo item.
            tradesSummary.Asset = selectedAssetId == null
                ? null
                : CurrentAccount.Connection.BusinessObjects.Assets.FirstOrDefault(a => a.Id == selectedAssetId);

            progress.Report("Process trades for " + tradesSummary.Asset?.Name);
            var trades = this.loadedTrades.Where(t =>
                selectedAssetId == (t.NetPnl?.Asset.Id ?? t.GrossPnl?.Asset.Id)).OrderBy(t => t.DateTime).ToArray();

            // Reports use the zero-based index, so the last report shows one less than the total.
            for (int i = 0; i < trades.Length; i++)
            {
                var trade = trades[i];
                this.tradeProcessor.Push(trade);
                progress.Report($"Process trades {i}/{trades.Length}");
            }

            // The rows are added after the pushes. If the processor handles trades later, the flag
            // set by AddNewTrade lets OnAsyncTimer refresh them.
            PopulateStatisticTableRows();
            ColorStatisticsCells();
            this.chartRenderer.RedrawBuffer();

            progress.Report("");
        }

        /// <summary>
        /// Shows both custom bounds as short dates in the selected time zone and marks the toolbar
        /// dirty so it repaints.
        /// </summary>
        private void UpdateCustomButtons()
        {
            this.customFromDateButton.Text = Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(this.range.From).ToShortDateString();
            this.customToDateButton.Text = Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(this.range.To).ToShortDateString();
            this.toolBarRenderer.BGisDirty();
        }

        /// <summary>
        /// Does nothing while the trades panel or its table is missing.
        /// </summary>
        private void OnExportTrades(NativeMenuItem item)
        {
            if (TradesPanel?.Table == null)
            {
                return;
            }

            ExporterData exporterData = TradesPanel.Table.GetExpoprterData();
            exporterData.PanelName = loc._("Trades");
            this.ShowExportDataPlugin(exporterData);
        }

        private void OnExportStatistics(NativeMenuItem item)
        {
            ExporterData exporterData = statisticTable.GetExpoprterData();
            exporterData.PanelName = loc._("Statistics");
            this.ShowExportDataPlugin(exporterData);
        }

        private void OnExportChart(NativeMenuItem item)
        {
            ExporterData exporterData = chartDataSeriesManager.GetExporterData();
            exporterData.PanelName = loc._("Chart series");
            this.ShowExportDataPlugin(exporterData);
        }

        /// <summary>
        /// Hosts a child plugin as a tab. A plugin already hosted is ignored. The reparent command
        /// runs through Window.Invoke. Header, border and control box are hidden, and the plugin
        /// gets the row filter. The title is tracked so the tab text follows it, and the layout
        /// runs again so the new window gets its row and margin.
        /// </summary>
        private void PopulatePlugin(IPlugin obj, bool visibility, PluginDataObjectFilterHandler filterHandler)
        {
            if (childPlugins.Contains(obj))
            {
                return;
            }

            this.Window.Invoke(() => { Application.Instance.SendCommand(new ApplicationCommandSetParent { Plugin = obj, Parent = this }); });

            string title = string.Empty;
            if (obj is Plugin p)
            {
                p.ControlBoxVisible = false;
                p.HeaderVisible = false;
                p.BorderVisible = false;
                p.OnTitleChanged += Plugin_OnTitleChanged;
                title = p.TitleWithDetails;
                p.DataObjectFilter = filterHandler;
            }

            obj.Window.Layout.Visible = visibility;
            childPlugins.Add(obj);

            var tabItem = CreateTabItem(title, obj, visibility);

            tabsToolBarRenderer.AddItem(tabItem);
            this.OnLayoutUpdated();
        }

        /// <summary>
        /// Updates the text of every tab whose Tag is the plugin whose title changed.
        /// </summary>
        private void Plugin_OnTitleChanged(Plugin obj)
        {
            foreach (var item in tabsToolBarRenderer.Items)
            {
                if (item.Tag is Plugin plugin && obj.Equals(plugin))
                {
                    ((ToolBarRendererGroupPanelItem)item).Text = plugin.TitleWithDetails;
                }
            }
        }

        /// <summary>
        /// Maps raw group values to localized titles; unknown values pass through unchanged.
        /// </summary>
        private string StatisticTable_FormatGroup(string groupValue)
        {
            switch (groupValue)
            {
                case METRICS_TABLE_GROUP:
                    return loc.key("Metrics");

                case TOTAL_TABLE_GROUP:
                    return loc.key("Total");

                case WIN_TABLE_GROUP:
                    return loc.key("Win");

                case LOSS_TABLE_GROUP:
                    return loc.key("Loss");

                default:
                    return groupValue;
            }
        }

        /// <summary>
        /// Adds thirteen rows in four groups, each bound to the current summary, with drawing
        /// suspended until regrouping is done. ClearViews removes them together with the summary
        /// they read, so this must run again after each replay.
        /// </summary>
        public void PopulateStatisticTableRows()
        {
            statisticTable.SuspendDrawing = true;
            statisticTable.AddItem(new AccountPerformanceTableItem(tradesSummary, AccountPerformanceItemType.ProfitFactor, loc.key("Profit factor"), METRICS_TABLE_GROUP, 20));
            statisticTable.AddItem(new AccountPerformanceTableItem(tradesSummary, AccountPerformanceItemType.RecoveryFactor, loc.key("Recovery factor"), METRICS_TABLE_GROUP, 50));
            statisticTable.AddItem(new AccountPerformanceTableItem(tradesSummary, AccountPerformanceItemType.WinLossRatio, loc.key("Win/Loss ratio"), METRICS_TABLE_GROUP, 60));
            statisticTable.AddItem(new AccountPerformanceTableItem(tradesSummary, AccountPerformanceItemType.Drawdown, loc.key("Drawdown"), METRICS_TABLE_GROUP, 70));

            statisticTable.AddItem(new AccountPerformanceTableItem(tradesSummary, AccountPerformanceItemType.TotalTradesCount, loc.key("Trades count"), TOTAL_TABLE_GROUP, 10));
            statisticTable.AddItem(new AccountPerformanceTableItem(tradesSummary, AccountPerformanceItemType.TotalProfitLoss, loc.key("Profit/Loss"), TOTAL_TABLE_GROUP, 20));
            statisticTable.AddItem(new AccountPerformanceTableItem(tradesSummary, AccountPerformanceItemType.Fee, loc.key("Fee"), TOTAL_TABLE_GROUP, 30));

            statisticTable.AddItem(new AccountPerformanceTableItem(tradesSummary, AccountPerformanceItemType.WinTradesCount, loc.key("Trades count"), WIN_TABLE_GROUP, 10));
            statisticTable.AddItem(new AccountPerformanceTableItem(tradesSummary, AccountPerformanceItemType.Profit, loc.key("Profit"), WIN_TABLE_GROUP, 20));
            statisticTable.AddItem(new AccountPerformanceTableItem(tradesSummary, AccountPerformanceItemType.WinStreak, loc.key("Streak"), WIN_TABLE_GROUP, 30));

            statisticTable.AddItem(new AccountPerformanceTableItem(tradesSummary, AccountPerformanceItemType.LossTradesCount, loc.key("Trades count"), LOSS_TABLE_GROUP, 10));
            statisticTable.AddItem(new AccountPerformanceTableItem(tradesSummary, AccountPerformanceItemType.Loss, loc.key("Loss"), LOSS_TABLE_GROUP, 20));
            statisticTable.AddItem(new AccountPerformanceTableItem(tradesSummary, AccountPerformanceItemType.LossStreak, loc.key("Streak"), LOSS_TABLE_GROUP, 30));
            statisticTable.Regroup();
            statisticTable.SuspendDrawing = false;
            statisticTable.Resort();
        }

        /// <summary>
        /// The Tag links a tab to its content, which TabItem_OnMouseClick and Plugin_OnTitleChanged
        /// use. Tabs cannot be closed and have no burger menu.
        /// </summary>
        private ToolBarRendererGroupPanelItem CreateTabItem(string name, object obj, bool isSelected)
        {
            var toolbarRendererGroupPanelItem = new ToolBarRendererGroupPanelItem
            {
                Tag = obj,
                Text = name,
                IsSimulated = false,
                AllowClose = false,
                Selected = isSelected,
                AllowBurger = false,
            };
            toolbarRendererGroupPanelItem.OnMouseClick += TabItem_OnMouseClick;

            return toolbarRendererGroupPanelItem;
        }

        /// <summary>
        /// Accepts only trading objects that belong to the account selected in the toolbar at call
        /// time, matched on both connection Id and account Id. It rejects the object when either
        /// account is missing or the toolbar account is fake.
        /// </summary>
        private bool IsAllowedTradingObject(object obj)
        {
            if (obj is not ITradingObject tradingObject)
            {
                return false;
            }
            if (tradingObject.Account == null)
            {
                return false;
            }
            var toolbarAccount = CurrentAccount;
            if (toolbarAccount == null)
            {
                return false;
            }
            if (toolbarAccount.State == BusinessObjectState.Fake)
            {
                return false;
            }
            if ((toolbarAccount as BusinessObject)?.ConnectionId != (tradingObject.Account as BusinessObject).ConnectionId)
            {
                return false;
            }
            if (toolbarAccount?.Id != tradingObject.Account.Id)
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Applies the deferred refresh. The flag is cleared before updating, so trades processed
        /// during the update raise it again for the next tick.
        /// </summary>
        public override void OnAsyncTimer()
        {
            base.OnAsyncTimer();
            if (needUpdateGUI)
            {
                needUpdateGUI = false;

                statisticTable.UpdateAllItems();
                ColorStatisticsCells();
                chartRenderer.RedrawBuffer();
            }
        }

        /// <summary>
        /// Builds four grid rows and one column. Row 1 holds the chart and gets 100 × hKoef, cast
        /// to int, while the other rows get 100. The default factor replaces a value that
        /// IsNanOrDefault rejects.
        /// </summary>
        private void ReinitializeGridStructure(double hKoef = HKOEF_SPLITTER_DEFAULT)
        {
            if (hKoef.IsNanOrDefault())
            {
                hKoef = HKOEF_SPLITTER_DEFAULT;
            }


            var defaultPixelSize = 100;

            Window.ReinitializeGridStructure(new NativeGridDefinition
            {
                Rows = new List<NativeGridItemDefinitionDefinition>
                {
                    new(true, defaultPixelSize),
                    new(false, (int) (defaultPixelSize * hKoef)),
                    new(true, defaultPixelSize),
                    new(false, defaultPixelSize),
                },
                Columns = new List<NativeGridItemDefinitionDefinition>
                {
                    new(false, defaultPixelSize),
                }
            });
        }

        /// <summary>
        /// Uses fixed green, red and gray cell colors regardless of the selected theme.
        /// </summary>
        public override void OnThemeChanged()
        {
            base.OnThemeChanged();

            positiveCellForeColor = Color.FromArgb(50, 219, 135);
            negativeCellForeColor = Color.FromArgb(251, 87, 87);
            defaultCellForeColor = Color.FromArgb(196, 199, 215);
        }

        /// <summary>
        /// Resets everything a replay fills: table rows, chart series and processor state, plus a
        /// new summary. It runs both inside the background load and from the asset handler.
        /// </summary>
        private void ClearViews()
        {
            statisticTable.ClearAll();
            this.chartRenderer.RedrawBuffer();
            this.chartDataSeriesManager.Clear();
            this.tradeProcessor.Reset();
            this.tradesSummary = new TradesSummary();
        }

        /// <summary>
        /// Opens the export screen for the given data, with this panel as owner and its ID as
        /// marker.
        /// </summary>
        private void ShowExportDataPlugin(ExporterData exporterData)
        {
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
            {
                Marker = ID,
                Owner = this,
                Name = "ExportScreenPlugin",
                Parameters = new PluginParameters().Add("PARAMETER", exporterData)
            });
        }

        /// <summary>
        /// Read from the linking service registered in Initialize.
        /// </summary>
        public LinkingState LinkingState => GetService<LinkingPluginService>().LinkingState;

        /// <summary>
        /// Subscriptions are forwarded to the linking service, which raises the event.
        /// </summary>
        public event EventHandler<LinkingEntityEventArgs> LinkingStateChanged
        {
            add => GetService<LinkingPluginService>().LinkingStateChanged += value;
            remove => GetService<LinkingPluginService>().LinkingStateChanged -= value;
        }
    }
}
