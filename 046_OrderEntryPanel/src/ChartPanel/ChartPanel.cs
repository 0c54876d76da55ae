using ChartPanel.Export;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using OpenTelemetry.Exporter;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.BrowserPanel;
using TradingPlatform.PresentationLayer.Plugins.Input;
using TradingPlatform.PresentationLayer.Plugins.NativeControl;
using TradingPlatform.PresentationLayer.Plugins.OptionsChain;
using TradingPlatform.PresentationLayer.Plugins.Presentation;
using TradingPlatform.PresentationLayer.Plugins.Renderers;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking.Handling;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking.ModelHandlers;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking.Models.Args;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking.Models.Scopes;
using TradingPlatform.PresentationLayer.Plugins.Services.SymbolsMapping;
using TradingPlatform.PresentationLayer.Plugins.Timezone;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Aggregation;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General.View;
using TradingPlatform.Screener.Service.Grpc.Server.Filtering.Operands;
using TradingPlatform.PresentationLayer.Renderers.Toolbar;
using TradingPlatform.PresentationLayer.Plugins.Hotkeys;
using Chart = TradingPlatform.PresentationLayer.Renderers.Chart.Chart;
using Quote = TradingPlatform.BusinessLayer.Quote;
// aliases of native controls no file holds and nothing here uses (CHARTPANEL_NATIVE_CONTROLS is not defined)
#if CHARTPANEL_NATIVE_CONTROLS
using SplitContainer = TradingPlatform.PresentationLayer.Plugins.NativeControl.SplitContainer;
using TabControl = TradingPlatform.PresentationLayer.Plugins.NativeControl.TabControl;
using TabPage = TradingPlatform.PresentationLayer.Plugins.NativeControl.TabPage;
#endif
using TradingPlatform.PresentationLayer.Renderers.LadderView;
using TradingPlatform.PresentationLayer.Renderers.Toolbar.ToolItems;
using TradingPlatform.PresentationLayer.TimeSales;
using TradingPlatform.PresentationLayer.TimeSales.Plugins.TimeSales;
using TradingPlatform.BusinessLayer.Feed;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.Screener.Service.Grpc.Server.Search;
using TimeZone = TradingPlatform.BusinessLayer.TimeZone;
// as above
#if CHARTPANEL_NATIVE_CONTROLS
using Control = TradingPlatform.PresentationLayer.Plugins.NativeControl.Control;
#endif

namespace ChartPanel
{
    public partial class ChartPanel :
            Plugin,
            IGetOrderParameters,
            IIndicatorSupportedPlugin,
            IAggregationSupportedPlugin,
            IDrawingToolSupportedPlugin,
            ISymbolsMappingDependency,
            ILinkable,
            ILinkingArgumentProvider,
            ILinkingArgumentHandler,
            ISupportGlobalRefreshAndReloadHistory
    {
        #region Constants

        /// <summary>
        /// Default splitter coefficients, used when no restored value is present.
        /// </summary>
        private const double VKOEF_SPLITTER1_DEFAULT = 7.0;
        private const double VKOEF_SPLITTER2_DEFAULT = 2.0;

        private const int CHART_DEFAULT_COLUMN_INDEX = 0;
        private const int POWER_TRADES_DEFAULT_COLUMN_INDEX = 2;
        private const int TIMESALES_DEFAULT_COLUMN_INDEX = 4;

        /// <summary>
        /// Column indexes must stay below this count.
        /// </summary>
        private const int MAX_COLUMNS = 5;

        #endregion Constants

        #region Fields

        #region Protected fields

        // ChartPanel.Settings.cs holds the fuller copy of this member; this one is not built (CHARTPANEL_SECOND_COPY is not defined)
#if CHARTPANEL_SECOND_COPY
        public override IList<SettingItem> Settings
        {
            get => base.Settings;

            // A failure while applying settings is logged instead of thrown, so one bad saved
            // setting does not stop the panel from loading.
            set
            {
                try
                {
                    base.Settings = value;
                }
                catch (Exception ex)
                {
                    Core.Instance.Loggers.Log(ex);
                }
            }
        }

#endif
        // ChartPanel.EmbeddedPanels.cs holds these members too; this copy is not built (CHARTPANEL_SECOND_COPY is not defined)
#if CHARTPANEL_SECOND_COPY
        private IPlugin TimeSalesPanel { get; set; }
        private IPlugin PowerTradesPanel { get; set; }
#endif

        protected SidebarManager sidebarManager;

        // Base layout elements
        protected VolumeAnalisisBar VolumeAnalisisBar;
        protected ToolBarRenderer topToolBarRenderer;
        protected ChartDataGroupExporter chartDataExporter;

        /// <summary>
        /// Splitter coefficients restored from saved settings; null means the defaults apply.
        /// </summary>
        private double? restoredVkoefSplitter1 = null;
        private double? restoredVkoefSplitter2 = null;

        protected Chart chart;

        private ShowQuickOrderEntryChartCommand showQuickOeCommand;
        private ShowEndOfBarChartCommand showEndOfBarCommand;

        #region Toolbar items

        private Symbol symbol;
        private Account currentAccount;

        private bool enabledKeyBoardTrading;

        protected ToolBarRendererSymbolItem symbolController;
        protected ToolBarRendererComboButtonItem tfController;
        protected ToolbarRendererComboBoxItem rangeController;
        protected ToolbarRendererComboBoxItem styleController;
        protected ToolBarRendererButtonItem mouseTradingButtonViewController;
        protected ToolBarRendererButtonItem eventTradingButtonViewController;
        protected ToolBarRendererButtonItem enabledKeyBoardTradingButtonItem;
        protected ToolBarRendererButtonItem quickOEButtonViewController;
        protected ToolBarRendererButtonItem endofbarButtonViewController;
        protected ToolBarRendererButtonItem showQuickTradingToolbarButton;
        protected ToolBarRendererButtonItem showSideBarButton;
        protected ToolBarRendererSeparatorItem separatorItem;
        protected ToolBarRendererSeparatorItem separatorItem1;
        protected ToolBarRendererButtonItem showVolAnalysisToolbarButton;
        #endregion Toolbar items

        private INativeControl verticalSplitter2;
        private INativeControl verticalSplitter1;
        private bool showVAbar;

        protected virtual string OESendingSource => "Chart Embedded OE";

        private HotkeyInformation reduceOnlyHotkeyInfo;

        private DataLatencyObserver dataLatencyObserver;
        private bool invertColor;
        private bool enableEventTrading;
        private bool timeSalesVisible;
        private bool powerTradesPanelVisible;

        #endregion Protected fields

        #region Private fields

        const string SHARED_QUANTITY_PROP_NAME = "Quantity";
        const string SHARED_QTY_BUTTONS_PROP_NAME = "QtyButtons";
        const string SHARED_WIDTH_PROP_NAME = "Width";
        const string SHARED_IS_DEFAULT_TEMPLATE_EXISTS_PROP_NAME = "IsDefaultTemplateExists";

        private IPlugin oePlugin;
        private IList<SettingItem> oeSettings;
        private PluginParameters embeddedOeParameters;

        private bool showOe;
        private double oeQuantity;

        private TimeZone previousTimeZone;

        // ChartPanel.OrderEntryAndLinking.cs holds these fields (set true); this copy is not built (CHARTPANEL_SECOND_COPY is not defined)
#if CHARTPANEL_SECOND_COPY
        private bool showSideBar, showToolbar;
#endif

        #endregion Private fields

        #endregion Fields

        #region Properties
        #region Plugin overridden

        /// <summary>
        /// Only the chart model settings are saved per symbol.
        /// </summary>
        // ChartPanel.OrderEntryAndLinking.cs holds the fuller copies of these members; these are not built (CHARTPANEL_SECOND_COPY is not defined)
#if CHARTPANEL_SECOND_COPY
        public override IList<SettingItem> SettingsForSymbol => new List<SettingItem>
        {
            chart.Model.GetSettings(),
        };

        protected virtual Dictionary<Symbol, IList<SettingItem>> SettingsForSymbolCacheActive { get; } = new();
#endif
        #endregion Plugin overridden

        #region ManualyCreatedEntry

        static public IList<SettingItem> GeneralSettings
        {
            get
            {
                SettingItemGroup chartHotkeysGroup = new SettingItemGroup("FavoriteDrawings", FavoriteDrawingsManager.Settings)
                {
                    VisibilityMode = VisibilityMode.Writable
                };

                IList<SettingItem> settings = new List<SettingItem>
                {
                    chartHotkeysGroup,
                    new SettingItemBoolean(nameof(ShowConfirmationOnClosePanel), ChartPanel.ShowConfirmationOnClosePanel)
                    {
                        VisibilityMode = VisibilityMode.Writable
                    },
                    CompositeToolsCache.GlobalCache.SaveDrawings(CompositeToolsCache.GlobalCache.GetAll()),
                    new SettingItemGroup("ChartStaticSettings", Chart.StaticSettings)
                    {
                        VisibilityMode = VisibilityMode.Writable
                    }
                };
                return settings;
            }
            set
            {
                var settingsHolder = new SettingsHolder(value);

                // Each group is applied only when present, so older saved settings without a group
                // keep the current static value.
                if (settingsHolder.TryGetValue("FavoriteDrawings", out var styleDrawings))
                {
                    FavoriteDrawingsManager.Settings = (List<SettingItem>)styleDrawings.Value;
                }
                if (settingsHolder.TryGetValue(nameof(ShowConfirmationOnClosePanel), out var showConfirmationOnClosePanel))
                {
                    ChartPanel.ShowConfirmationOnClosePanel = (bool)showConfirmationOnClosePanel.Value;
                }
                if (settingsHolder.TryGetValue("ChartStaticSettings", out var staticSettings))
                {
                    Chart.StaticSettings = (List<SettingItem>)staticSettings.Value;
                }
                CompositeToolsCache.GlobalCache.LoadDrawings(settingsHolder);
                try
                {
                    // After loading, drawings that are not available everywhere or do not support
                    // global availability are taken out of the global cache.
                    foreach (var tool in CompositeToolsCache.GlobalCache.GetAll().Where(t => t is DataCacheTool cacheTool && (cacheTool.Availability != DrawingAvailability.All || !cacheTool.SupportGlobalAvailability)))
                    {
                        CompositeToolsCache.GlobalCache.Remove(tool);
                    }
                }
                catch (Exception ex)
                {
                    Core.Instance.Loggers.Log(ex);
                }
            }
        }

        public static PluginInfo GetInfo()
        {
            // The shared default window parameters are customized here for this panel: drop is
            // allowed, and the browser is used as a peer.
            var windowParameters = NativeWindowParameters.Panel;
            windowParameters.AllowDrop = true;
            windowParameters.BrowserUsageType = BrowserUsageType.AsPeer;

            return new PluginInfo
            {
                Name = nameof(ChartPanel),
                Title = loc.key("Chart"),
                Group = PluginGroup.History,
                ShortName = "Cht",
                SortIndex = 10,
                WindowParameters = windowParameters,
                HelpURL = "https://help.mitano.com/analytics-panels/chart",
                CustomProperties = new()
                {
                    { "SYMBOL_PROVIDER", true },
                    { "ALLOW_MANUAL_CREATION", true }
                },
                AllowSaveSymbolAndAccountToTemplate = true
            };
        }
        #endregion

        public override Size DefaultSize
        {
            get
            {
                int multiplicator = 3;
                int multiplicatorVertic = 2;
                // Small unit heights get a bigger multiplier so the default panel is not too
                // short; with a unit height of 200, 200 * 2 = 400 < 420, so the size becomes 4 x 3
                // units.
                if (UnitSize.Height * multiplicatorVertic < 420)
                {
                    multiplicator = 4;
                    multiplicatorVertic = 3;
                }

                return new Size(UnitSize.Width * multiplicator, UnitSize.Height * multiplicatorVertic);
            }
        }

        private bool IsMouseTradingEnabled => chart?.EvnorixChartTradingToolsRenderer?.MouseTradeEnabled ?? false;

        private bool IsTradingAllowed => chart?.IsTradingAllowed ?? false;

        protected IFormattedValueProvider FormattedValueProvider
        {
            get;

            private set;
        }

        #region Symbol & Account

        public override Symbol CurrentSymbol
        {
            get => symbol;
            set
            {
                if (symbolController != null)
                {
                    // Setting the same symbol again is skipped, except for options, which always
                    // go through so the change is applied again.
                    if (symbolController.CurrentSymbol == value && symbolController.CurrentSymbol?.SymbolType != SymbolType.Option)
                    {
                        return;
                    }
                    symbolController.CurrentSymbol = value;
                }
                else
                {
                    // Before the toolbar symbol control exists, the change is applied directly
                    // instead of through the control's value change.
                    OnSymbolControllerValueChanged(value);
                }
                UpdateTitle();
            }
        }

        protected virtual void OnSymbolControllerValueChanged(Symbol value)
        {
            // The outgoing symbol's settings are cached under its key before the switch, so they
            // can be restored when that symbol is chosen again.
            if (CurrentSymbol != null)
            {
                this.SettingsForSymbolCacheActive[CurrentSymbol] = SettingsForSymbol;
            }

            // The field is assigned before publishing and before the chart command, so any handler
            // that links back sees CurrentSymbol already equal to the new value and does not start
            // the change again.
            symbol = value; // Set variable "symbol" to remove making of a loop executing this code when sending linking message to model

            this.PublishLinking(LinkingScope.Symbol, CurrentSymbol);

            this.chart.Controller.ExecuteCommand(new ChartMvcCommand(ModelDataType.Symbol), symbol); // SymbolChanged in the file; the controller sets the symbol on Symbol

            if (this.oePlugin is ICurrentSymbol iCurrentSymbol)
                iCurrentSymbol.CurrentSymbol = symbolController.CurrentSymbol;
            if (this.oePlugin is ICurrentAccount iCurrentAccount)
                this.CurrentAccount = iCurrentAccount.CurrentAccount;

            if (TimeSalesPanel != null)
                ((ICurrentSymbol)TimeSalesPanel).CurrentSymbol = symbol;
            if (PowerTradesPanel != null)
                ((ICurrentSymbol)PowerTradesPanel).CurrentSymbol = symbol;

            UpdateMouseTradingButton();

            // A failure while restoring the cached settings of the new symbol is logged, so the
            // symbol change itself still completes.
            try
            {
                // Settings are restored only when the new symbol has an entry saved earlier; a
                // symbol seen for the first time keeps the current settings.
                if (this.CurrentSymbol != null && SettingsForSymbolCacheActive.TryGetValue(CurrentSymbol, out var settingItems))
                    Settings = settingItems;
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }

        public override Account CurrentAccount
        {
            get
            {
                // An explicitly set account wins; otherwise the account selected in the embedded
                // order entry is used, and the result is null when neither exists.
                return currentAccount ?? (oePlugin as ICurrentAccount)?.CurrentAccount;
            }

            set
            {
                currentAccount = value;

                if (oePlugin is ICurrentAccount iCurrentAccount)
                {
                    iCurrentAccount.CurrentAccount = value;
                }

                // The chart model is updated before the linking message is sent, so linked panels
                // and this chart agree on the account.
                chart.Model.Account = value;

                this.PublishLinking(LinkingScope.Account, CurrentAccount);
            }
        }

        public HistoryAggregation CurrentHistoryAggregation
        {
            get => chart?.Model?.Aggregation;
            set => this.chart.Controller.ExecuteCommand(new ChartMvcCommand(ModelDataType.Aggregation), value);
        }

        #endregion Symbol & Account

        #region EnabledKeyBoardTrading

        public bool EnabledKeyBoardTrading
        {
            get => this.enabledKeyBoardTrading;
            set
            {
                this.enabledKeyBoardTrading = value;
                // The flag is kept even when the chart does not exist yet; the caption renderer,
                // however, is always updated and must already exist.
                if (this.chart != null)
                {
                    this.chart.EnabledKeyBoardTrading = value;
                }

                if (this.enabledKeyBoardTradingButtonItem != null)
                {
                    this.enabledKeyBoardTradingButtonItem.Checked = value;
                }

                this.CaptionRenderer.IsKeyboardTrading = value;
                this.CaptionRenderer.BGisDirty();
            }
        }

        #endregion EnabledKeyBoardTrading

        #region ShowSideBar
        internal bool ShowSideBar
        {
            get { return showSideBar; }
            set
            {
                // Setting the current value again returns early, so the layout is not rebuilt for
                // no change; the same holds for the toolbar and volume bar.
                if (showSideBar == value)
                    return;
                showSideBar = value;
                if (showSideBarButton != null)
                    showSideBarButton.Checked = ShowSideBar;
                sidebarManager.IsVisible = value;
                // The layout is updated through Window.Invoke, so it runs on the window's thread
                // even when the flag is set from elsewhere.
                Window.Invoke(
                    () =>
                    {
                        UpdateLayout();
                    }
                );
            }
        }
        #endregion ShowSideBar

        #region ShowToolBar
        internal bool ShowToolBar
        {
            get { return showToolbar; }
            set
            {
                if (showToolbar == value)
                    return;
                showToolbar = value;
                if (this.topToolBarRenderer != null)
                    this.topToolBarRenderer.Visible = showToolbar;
                Window.Invoke(
                    () =>
                    {
                        UpdateLayout();
                    }
                );
            }
        }
        #endregion ShowToolBar

        #region ShowVABar
        internal bool ShowVABar
        {
            get { return showVAbar; }
            set
            {
                if (showVAbar == value)
                    return;
                showVAbar = value;
                // The toolbar button is updated only together with the bar; if the bar is not
                // created yet, only the flag is stored.
                if (this.VolumeAnalisisBar != null)
                {
                    this.VolumeAnalisisBar.Visible = showVAbar;
                    this.showVolAnalysisToolbarButton.Checked = showVAbar;
                }

                Window.Invoke(
                    () =>
                    {
                        UpdateLayout();
                    }
                );
            }
        }
        #endregion ShowVABar

        #region Quote Panel

        protected int OeAlignment
        {
            get
            {
                // With no embedded order entry, or no "Alignment" value from it, alignment falls
                // back to 1.
                return (int)((oePlugin as ISharedProperties)?.GetSharedPropertyValue("Alignment") ?? 1);
            }
        }

        #endregion Quote Panel
        #endregion Properties

        #region OE
        //IGetOrderParameters
        public PlaceOrderRequestParameters CurrentPlaceOrderParameters(OrderType orderType)
        {
            // The embedded order entry is reached by method name through ISharedProperties; the
            // result is null when there is no order entry or it returns something else.
            var orderParameters = (oePlugin as ISharedProperties)?.InvokeMethod("GetCurrentPlaceOrderParameters", new object[] { orderType }) as PlaceOrderRequestParameters;

            if (orderParameters != null)
            {
                // SendingSource is replaced with the panel title, so orders are attributed to this
                // panel.
                orderParameters.SendingSource = Title;
            }

            return orderParameters;
        }

        public string SendingSource
        {
            get { return Title; }
        }

        public bool TryPlaceOrder(OrderRequestParameters requestParameters, Action onSuccessCallback = null)
        {
            // Returns false when there is no embedded order entry or the call returns no boolean.
            return (bool?)(oePlugin as ISharedProperties)?.InvokeMethod("TryPlaceOrder", new object[] { requestParameters, onSuccessCallback }) ?? false;
        }

        #endregion OE

        protected virtual HistoryAggregation DefaultHistoryAggregation =>
            new HistoryAggregationTime(Period.MIN1);

        /// <summary>
        /// Static, so the close confirmation is shared by every chart panel; setting
        /// UseCloseConfirmation on one panel changes it for all of them.
        /// </summary>
        private static bool ShowConfirmationOnClosePanel { get; set; }

        public override bool UseCloseConfirmation
        {
            get => ShowConfirmationOnClosePanel;
            set => ShowConfirmationOnClosePanel = value;
        }

        /// <summary>
        /// Only these scopes are exchanged with linked panels; derived panels may narrow or extend
        /// the set.
        /// </summary>
        protected virtual LinkingScope[] AllowedLinkingScopes => new LinkingScope[]
        {
            LinkingScope.Symbol,
            LinkingScope.Account,
            LinkingScope.OrderParameters,
            new HistoryAggregationLinkingScope(),
            new HistoryRangeLinkingScope()
        };

        /// <summary>
        /// Unlike the OrderType overload, this one reads the shared property and does not set
        /// SendingSource.
        /// </summary>
        public PlaceOrderRequestParameters CurrentPlaceOrderParameters(OrderTypeBehavior orderTypeBehavior)
        {
            return (oePlugin as ISharedProperties)?.GetSharedPropertyValue("CurrentPlaceOrderParameters") as PlaceOrderRequestParameters;
        }

        public void ChartVisualTrading(IOrder parentOrder, ChartTradingOperation tradingOperation, ChartTradingOperationValues tradingOperationValues)
        {
            if (tradingOperation == ChartTradingOperation.ContextMenu)
            {
                // A left click at (-1, -1) stands in for a real mouse event to build the chart's
                // context menu, which then opens at its own Position.
                var contextMenu = chart.GetContextMenu(new NativeMouseEventArgs(NativeMouseButtons.Left, 1, -1, -1, 0), chart);
                Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
                {
                    Name = "ContextMenuPlugin",
                    Parameters = new PluginParameters("PARAMETER", contextMenu).Add("POSITION", contextMenu.Position)
                });
            }
        }
    }
}
