/*
 * Lists option and other symbols as simulated (paper) order requests in a grouped table, with
 * totals for greeks, P&L and cost. Symbols arrive from the lookup window or by drag and drop. Each
 * becomes a PaperModifyRequest that is handed to the OptionWatchlistProcessor, and table rows are
 * built from the processor's requests. Group rows carry buttons that step quantities up or down,
 * place every request of the group as a paper order, or open a chart, depth or time-and-sales view
 * for a strategy's synthetic symbol. Symbol loading runs as batches on a buffered background
 * queue, and the current cancellation source lets a repopulate or "Clear all" stop the batches
 * already queued. The three entries of buttonActions are matched by index to the chart, depth and
 * sales columns everywhere they are used.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using OptionAnalyticsPanel.AdditionalScreens;
using OptionAnalyticsPanel.Business;
using OptionAnalyticsPanel.InnerRenderers;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Options;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using TradingPlatform.PresentationLayer.Plugins.WatchlistPanel;
using TradingPlatform.PresentationLayer.Renderers;
using TradingPlatform.PresentationLayer.Renderers.Table;
using TradingPlatform.PresentationLayer.Renderers.Toolbar;

namespace OptionAnalyticsPanel.OptionWatchlist
{
    public partial class OptionWatchlistPanel : OptionAnalyticsPositionsPanel
    {
        #region Members

        /// <summary>
        /// Created in InitializeWatchlistToolBar and disposed in Dispose; its visibility follows
        /// ShowWatchlistToolbar, and OnLayoutUpdated sizes it.
        /// </summary>
        private ToolBarRenderer toolBarRenderer;
        /// <summary>
        /// Opens the symbol lookup when clicked; LockWatchlist disables it while the panel is
        /// locked.
        /// </summary>
        private ToolBarRendererButtonItem addInstrumentToolbarItem;
        /// <summary>
        /// Hidden right after creation and given no click handler.
        /// </summary>
        private ToolBarRendererButtonItem instrumentListToolbarItem;
        /// <summary>
        /// Right-aligned label created with empty text; nothing else in this class writes to it.
        /// </summary>
        private ToolBarRendererLabelItem indicatorLoadingToolbarItem;
        /// <summary>
        /// Hidden right after creation, yet its Enabled state still follows LockWatchlist.
        /// </summary>
        private ToolBarRendererButtonItem indicatorManagerToolbarItem;
        /// <summary>
        /// Toggles LockWatchlist when clicked; its Checked state mirrors the lock.
        /// </summary>
        private ToolBarRendererButtonItem lockPanelToolbarItem;
        /// <summary>
        /// Shows the progress text written through ProcessingText while symbols load.
        /// </summary>
        private ToolBarRendererLabelItem processingTextToolbarItem;

        /// <summary>
        /// Context-menu entries built in InitializeTableContextMenu; UpdateContextItemsState
        /// refreshes their text and enabled state before the menu opens.
        /// </summary>
        private NativeMenuItem addSymbolsMenuItem;
        private NativeMenuItem clearAllMenuItem;
        private NativeMenuItem lockPanelMenuItem;
        private NativeMenuItem resetStrategyIdMenuItem;

        /// <summary>
        /// Backing field of ShowWatchlistToolbar.
        /// </summary>
        private bool showWatchlistToolbar;
        /// <summary>
        /// Backing field of LockWatchlist; every other piece of code reads the property.
        /// </summary>
        private bool locked;
        /// <summary>
        /// Backing field of ProcessingText, which is written from the background loading task.
        /// </summary>
        private string processingText;

        /// <summary>
        /// Replaced by a new source on every AbortLoadingSymbols. AddSymbols captures the token
        /// when it queues a batch, so an abort stops only batches queued before it.
        /// </summary>
        private CancellationTokenSource cts;
        /// <summary>
        /// Buffered queue that runs each symbol-loading batch away from the UI thread. Started in
        /// Initialize and stopped in Dispose; AddSymbols reads its QueueDepth to decide when to
        /// clear the progress text.
        /// </summary>
        private ActionBufferedProcessor taskLoadProcessor;
        /// <summary>
        /// Three actions, in this order: index 0 for chart, 1 for depth, 2 for time and sales. This
        /// follows the arrays in InitializeActionButtons, and row editing, colour updates, captions
        /// and button visibility all index them that way.
        /// </summary>
        private WatchlistPanelButtonAction[] buttonActions;

        /// <summary>
        /// Holds the same object that Initialize assigns to the base Processor, typed so
        /// watchlist-specific members (StrategyGroupsByIDs, GetAdditionalItem, PlacePaper,
        /// ResetStrategyId) can be reached.
        /// </summary>
        private OptionWatchlistProcessor processor;

        /// <summary>
        /// Pause in milliseconds between starting placements from a group's Buy or Sell button. The
        /// pause applies only when the value is 10 or more, so the 1 to 9 range that the setting
        /// allows means no pause.
        /// </summary>
        public int PlacingOrdersDelay { get; set; } = 10;

        #endregion
        #region Static

        /// <summary>
        /// Registration data for the panel. AllowDrop lets the window accept the drops handled in
        /// OnDragDrop, and the ALLOW_MANUAL_CREATION custom property is set to true.
        /// </summary>
        public static PluginInfo GetInfo()
        {
            var windowParameters = NativeWindowParameters.Panel;
            windowParameters.AllowDrop = true;
            windowParameters.BrowserUsageType = BrowserUsageType.Resizable;

            return new PluginInfo
            {
                Name = "OptionWatchlistPanel",
                Title = loc.key("Option watchlist"),
                Group = PluginGroup.Tool,
                ShortName = "OWLi",
                SortIndex = 20,
                WindowParameters = windowParameters,
                CustomProperties = new Dictionary<string, object>
                {
                    { "ALLOW_MANUAL_CREATION", true },
                }
            };
        }

        #endregion

        #region Properties

        /// <summary>
        /// Three layout units wide and one unit high.
        /// </summary>
        public override Size DefaultSize => new Size(UnitSize.Width * 3, UnitSize.Height);
        // The processor replays the fills from its active symbol's connection (as the option analytics panel joins them).
        public override Symbol CurrentSymbol
        {
            get => base.CurrentSymbol;
            // The processor is created in Initialize, so the null check covers symbol assignments
            // made before it exists; afterwards each new symbol is also pushed to
            // processor.ActiveSymbol.
            set { base.CurrentSymbol = value; if (processor != null) processor.ActiveSymbol = value; }
        }
        /// <summary>
        /// The setter dereferences toolBarRenderer, so it may only run after
        /// InitializeWatchlistToolBar. It then reruns OnLayoutUpdated through the window so the
        /// table's top margin grows or shrinks with the toolbar.
        /// </summary>
        protected bool ShowWatchlistToolbar
        {
            get => showWatchlistToolbar;
            set
            {
                showWatchlistToolbar = value;
                toolBarRenderer.Visible = value;
                Window?.Invoke(OnLayoutUpdated);
            }
        }
        /// <summary>
        /// Locking turns off row and column reordering, filtering, sorting and the group and header
        /// context menus, and disables the add-instrument and indicator buttons. It touches
        /// positionsTable and the toolbar items, so it works only after Initialize. Menu text and
        /// the add and clear-all entries are refreshed separately in UpdateContextItemsState.
        /// </summary>
        public bool LockWatchlist
        {
            get => locked;
            private set
            {
                locked = value;

                positionsTable.AllowRowsReordering = !LockWatchlist;
                positionsTable.LockSorting = LockWatchlist;
                positionsTable.AllowColumnsReordering = !LockWatchlist;
                positionsTable.AllowFilter = !LockWatchlist;
                positionsTable.AllowGroupContextMenu = !LockWatchlist;
                positionsTable.AllowHeaderContextMenu = !LockWatchlist;
                addInstrumentToolbarItem.Enabled = !LockWatchlist;
                indicatorManagerToolbarItem.Enabled = !LockWatchlist;
                lockPanelToolbarItem.Checked = LockWatchlist;
            }
        }
        /// <summary>
        /// The positions group that the base panel can show is turned off here.
        /// </summary>
        protected override bool ShowPositionGroup => false;

        /// <summary>
        /// Written from the loading task with the "(i/n)" progress text and cleared when loading
        /// ends. The null check lets it be set before the toolbar label exists, and BGisDirty asks
        /// the toolbar to redraw with the new text.
        /// </summary>
        protected string ProcessingText
        {
            get => processingText;
            set
            {
                processingText = value;
                if (processingTextToolbarItem != null)
                {
                    processingTextToolbarItem.Text = value;
                    toolBarRenderer?.BGisDirty();
                }
            }
        }

        #endregion

        #region Overrides
        
        /// <summary>
        /// The order matters. columnChecker and DataObjectFilter are in place before base
        /// initialization runs, and the processor exists before the toolbar, menu and button
        /// actions are wired. ShowWatchlistToolbar is set last because its setter needs the toolbar
        /// and triggers a layout pass.
        /// </summary>
        public override void Initialize()
        {
            columnChecker = new OptionWatchlistColumnChecker();
            DataObjectFilter = PositionDataObjectFilter;
            base.Initialize();

            // A fresh cancellation source and a running load queue are needed before the first
            // AddSymbols call.
            cts = new CancellationTokenSource();
            taskLoadProcessor = new ActionBufferedProcessor();
            taskLoadProcessor.Start();

            // Uses its own PaperRequestManager with Black-Scholes pricing by default; applying the
            // "PricingModel" setting later replaces the model.
            processor = new OptionWatchlistProcessor(new PaperRequestManager { })
            {
                PricingModel = PriceModel.CreateModel(PriceModels.BlackScholes),
            };
            // The base panel works through Processor while this class uses the typed field; both
            // refer to this one instance.
            Processor = processor;
            // Paired with processor.Unsubscribe in Dispose.
            processor.Subscribe();

            InitializeWatchlistToolBar();
            InitializeTableContextMenu();
            // Creates buttonActions, which row creation, row editing info and the Settings setter
            // all index, so it must run before any of them.
            InitializeActionButtons();

            CustomPluginTitle = new TablePluginTitle(positionsTable);
            positionsTable.ShowTotal = true;
            positionsTable.ShowCreatePanelContextMenu = true;
            // Dragging rows out of the table goes through PositionsTable_OnDoDragDrop, which hands
            // out copies of the requests.
            positionsTable.OnDoDragDrop += PositionsTable_OnDoDragDrop;
            positionsTable.OnSettingsContextMenuClick += () => ShowPanelSettings();

            ShowWatchlistToolbar = true;
        }

        /// <summary>
        /// Builds one WatchlistPanelButtonAction per per-row button column, stores it in that
        /// column's AdditionalSettings so button clicks can find it, and subscribes to its code,
        /// text and colour changes so existing rows are refreshed.
        /// </summary>
        private void InitializeActionButtons()
        {
            // Parallel arrays: position i pairs a column with the panel code its button opens, and
            // this order fixes the indices of buttonActions.
            int[] columnIds = { idChart, idDepth, idSales };
            string[] codes = { "ChartPanel", "MarketDepthPanel", "TimeAndSalesPanel" };

            var buttensActions = new List<WatchlistPanelButtonAction>();
            for (int i = 0; i < columnIds.Length; i++)
            {
                // allowTradingPanels is false, so these buttons are not set up for trading panels.
                var action = new WatchlistPanelButtonAction(allowTradingPanels: false)
                {
                    Code = codes[i]
                };

                positionsTable.columns[columnIds[i]].AllowFiltering = false;
                positionsTable.columns[columnIds[i]].AdditionalSettings = action;
                positionsTable.columns[columnIds[i]].ContentAlignment = DataGridViewContentAlignment.MiddleCenter;

                buttensActions.Add(action);

                // Each change event refreshes rows already in the table: a code change rechecks
                // button visibility, a text change redraws captions, and a colour change recolours
                // buttons.
                action.CodeChanged += ButtonAction_CodeChanged;
                action.ButtonTextChanged += Act_ButtonTextChanged;
                action.ButtonColorChanged += Act_ButtonColorChanged;
            }

            buttonActions = buttensActions.ToArray();
        }
        /// <summary>
        /// Builds the toolbar items from left to right, each assigned to its field inside the
        /// AddItem call. The add and processing-label items sit on the left; the loading label,
        /// indicator and lock items are right-aligned.
        /// </summary>
        private void InitializeWatchlistToolBar()
        {
            // Bound to the panel window; the toolbar must exist before ShowWatchlistToolbar or
            // ProcessingText can update it.
            toolBarRenderer = new ToolBarRenderer(Window);
            toolBarRenderer.Initialize();
            toolBarRenderer.Padding = new NativeThickness(3, 3, 3, 0);
            toolBarRenderer.AddItem(addInstrumentToolbarItem = new ToolBarRendererButtonItem
            {
                Width = 20,
                Height = 20,
                Padding = 5,
                Mode = ToolBarRendererImageButtonItemMode.Text,
                Glyph = "\uE914",
            });
            toolBarRenderer.AddItem(instrumentListToolbarItem = new ToolBarRendererButtonItem
            {
                Width = 20,
                Height = 20,
                Padding = 5,
                Mode = ToolBarRendererImageButtonItemMode.Text,
                Glyph = "\uE91F",
            });
            toolBarRenderer.AddItem(processingTextToolbarItem = new ToolBarRendererLabelItem
            {
                Height = 16,
                HorizontalAligment = ToolBarRendererBaseItemHorizontalAligment.Left,
                ForeColor = Color.FromArgb(50, 219, 135),
                Padding = 5,
            });
            toolBarRenderer.AddItem(indicatorLoadingToolbarItem = new ToolBarRendererLabelItem
            {
                HorizontalAligment = ToolBarRendererBaseItemHorizontalAligment.Right,
                Padding = 5,
                Height = 18,
                Text = "",
            });
            toolBarRenderer.AddItem(indicatorManagerToolbarItem = new ToolBarRendererButtonItem
            {
                GlyphFont = Resources.Fonts.ChartIconsFont12,
                Width = 20,
                Height = 20,
                Padding = 5,
                Mode = ToolBarRendererImageButtonItemMode.Text,
                HorizontalAligment = ToolBarRendererBaseItemHorizontalAligment.Right,
                Glyph = "\uE900",
            });
            toolBarRenderer.AddItem(lockPanelToolbarItem = new ToolBarRendererButtonItem
            {
                Width = 20,
                Height = 20,
                Padding = 5,
                Mode = ToolBarRendererImageButtonItemMode.Text,
                HorizontalAligment = ToolBarRendererBaseItemHorizontalAligment.Right,
                Glyph = "\uE903",
                GlyphFont = Resources.Fonts.IconsFont16,
            });

            // Only the add and lock items get click handlers; the add item goes through
            // ShowSymbolLookup, the same path as the "Add symbols" menu entry.
            addInstrumentToolbarItem.OnMouseClick += (ToolBarRendererBaseItem arg) => ShowSymbolLookup();
            lockPanelToolbarItem.OnMouseClick += (ToolBarRendererBaseItem arg) => LockWatchlist = !LockWatchlist;
            indicatorManagerToolbarItem.Visible = false;
            instrumentListToolbarItem.Visible = false;
        }
        /// <summary>
        /// Builds the watchlist's menu entries and reorders the base table menu. The base "analyse"
        /// entry is removed, and "remove selected" is moved into the watchlist block after "Add
        /// symbols". The resulting tail is: separator, reset order number, separator, add symbols,
        /// remove selected, clear all, lock.
        /// </summary>
        private void InitializeTableContextMenu()
        {
            addSymbolsMenuItem = new NativeMenuItem
            {
                Action = AddSymbolsMenuItemClick,
                ClickType = NativeMenuClickType.Default,
            };
            clearAllMenuItem = new NativeMenuItem
            {
                Action = ClearAllMenuItemClick,
                ClickType = NativeMenuClickType.Default,
            };
            lockPanelMenuItem = new NativeMenuItem
            {
                Action = (NativeMenuItem arg) => LockWatchlist = !LockWatchlist,
                ClickType = NativeMenuClickType.Default,
            };
            resetStrategyIdMenuItem = new NativeMenuItem
            {
                Action = (NativeMenuItem arg) =>
                {
                    // Distinct makes each strategy reset once however many of its legs are
                    // selected. For example, three selected legs of one strategy and one leg of
                    // another give two ResetStrategyId calls.
                    var groups = GetSelectedStrategyRequests().Select(r => r.StrategyId).Distinct().ToList();
                    if (groups.Count > 0)
                    {
                        foreach (var group in groups)
                            processor?.ResetStrategyId(group);
                    }
                },
                ClickType = NativeMenuClickType.Default,
            };

            positionsTable.ContextMenuItems.Remove(analysePaperMenuItem);
            positionsTable.ContextMenuItems.Remove(removePaperMenuItem);
            positionsTable.ContextMenuItems.Add(new NativeMenuSeparator());
            positionsTable.ContextMenuItems.Add(resetStrategyIdMenuItem);
            positionsTable.ContextMenuItems.Add(new NativeMenuSeparator());
            positionsTable.ContextMenuItems.Add(addSymbolsMenuItem);
            positionsTable.ContextMenuItems.Add(removePaperMenuItem);
            positionsTable.ContextMenuItems.Add(clearAllMenuItem);
            positionsTable.ContextMenuItems.Add(lockPanelMenuItem);
        }
        /// <summary>
        /// Initializes the columns from a template item whose request, additional info and actions
        /// are all null, so only column definitions come from it. Several columns get group totals,
        /// and the greek, break-even, residual-intrinsic and market-value totals are marked
        /// Weighted. The text of every total comes from PositionsTable_TableFormatTotal.
        /// </summary>
        protected override void InitializeTableColumns()
        {
            positionsTable.Initialize(new OptionWatchlistPaperTableItem(null, null, null), null);
            positionsTable.columns[idOptionDelta].ShowTotal = true;
            positionsTable.columns[idDollarDelta].ShowTotal = true;
            positionsTable.columns[idGamma].ShowTotal = true;
            positionsTable.columns[idDollarGamma].ShowTotal = true;
            positionsTable.columns[idDollarGamma1pct].ShowTotal = true;
            positionsTable.columns[idRequestPnl].ShowTotal = true;
            positionsTable.columns[idRequestPnlRealized].ShowTotal = true;
            positionsTable.columns[idRequestPnlUnrealized].ShowTotal = true;
            positionsTable.columns[idPnlIntervalPct].ShowTotal = true;
            positionsTable.columns[idBreakEvenPoints].ShowTotal = true;
            positionsTable.columns[idBreakEvenPointsPct].ShowTotal = true;
            positionsTable.columns[idCost].ShowTotal = true;
            positionsTable.columns[idResidualIntrinsicValue].ShowTotal = true;
            positionsTable.columns[idMarketValue].ShowTotal = true;
            positionsTable.columns[idBreakEvenPoints].TotalType = AdvancedDataGridViewTextBoxColumnTotalType.Weighted;
            positionsTable.columns[idResidualIntrinsicValue].TotalType = AdvancedDataGridViewTextBoxColumnTotalType.Weighted;
            positionsTable.columns[idMarketValue].TotalType = AdvancedDataGridViewTextBoxColumnTotalType.Weighted;
            positionsTable.columns[idOptionDelta].TotalType = AdvancedDataGridViewTextBoxColumnTotalType.Weighted;
            positionsTable.columns[idDollarDelta].TotalType = AdvancedDataGridViewTextBoxColumnTotalType.Weighted;
            positionsTable.columns[idGamma].TotalType = AdvancedDataGridViewTextBoxColumnTotalType.Weighted;
            positionsTable.columns[idDollarGamma].TotalType = AdvancedDataGridViewTextBoxColumnTotalType.Weighted;
            positionsTable.columns[idDollarGamma1pct].TotalType = AdvancedDataGridViewTextBoxColumnTotalType.Weighted;
            // Group-row button cells. The add/delete button (captioned Buy) is green and the side
            // button (captioned Sell) is red, with captions from
            // PositionsTable_GetValueForGroupRowEditingInfo.
            positionsTable.GroupRowCellsEditingInfo[idGpModifyButton] = new TableEditingInfo
            {
                ControlType = ControlType.Button,
            };
            positionsTable.GroupRowCellsEditingInfo[idGpAddDeleteButton] = new TableEditingInfo
            {
                ControlType = ControlType.Button,
                ButtonColor = TableEditingInfoButtonColor.Green,
            };
            positionsTable.GroupRowCellsEditingInfo[idGpSideButton] = new TableEditingInfo
            {
                ControlType = ControlType.Button,
                ButtonColor = TableEditingInfoButtonColor.Red,
            };
            positionsTable.GroupRowCellsEditingInfo[idGpChartButton] = new TableEditingInfo
            {
                ControlType = ControlType.Button,
            };
            positionsTable.GroupRowCellsEditingInfo[idGpDepthButton] = new TableEditingInfo
            {
                ControlType = ControlType.Button,
            };
            positionsTable.GroupRowCellsEditingInfo[idGpSalesButton] = new TableEditingInfo
            {
                ControlType = ControlType.Button,
            };

            // Button columns hold no data worth filtering or sorting, so both are turned off and
            // the buttons are centred.
            positionsTable.columns[idChart].AllowFiltering = false;
            positionsTable.columns[idDepth].AllowFiltering = false;
            positionsTable.columns[idSales].AllowFiltering = false;
            positionsTable.columns[idGpAddDeleteButton].AllowFiltering = false;
            positionsTable.columns[idGpSideButton].AllowFiltering = false;

            positionsTable.columns[idChart].UseSorting = false;
            positionsTable.columns[idDepth].UseSorting = false;
            positionsTable.columns[idSales].UseSorting = false;
            positionsTable.columns[idGpAddDeleteButton].UseSorting = false;
            positionsTable.columns[idGpSideButton].UseSorting = false;

            positionsTable.columns[idChart].ContentAlignment = DataGridViewContentAlignment.MiddleCenter;
            positionsTable.columns[idDepth].ContentAlignment = DataGridViewContentAlignment.MiddleCenter;
            positionsTable.columns[idSales].ContentAlignment = DataGridViewContentAlignment.MiddleCenter;
            positionsTable.columns[idGpAddDeleteButton].ContentAlignment = DataGridViewContentAlignment.MiddleCenter;
            positionsTable.columns[idGpSideButton].ContentAlignment = DataGridViewContentAlignment.MiddleCenter;
        }

        #region Plugin

        /// <summary>
        /// Rebuilds the table from the processor: it clears the progress text, stops queued symbol
        /// loading, empties the table, asks the processor to repopulate and regroups the rows.
        /// </summary>
        public override void Populate(PluginParameters args = null)
        {
            base.Populate(args);
            // Only a panel initialized as visible or hidden rebuilds its table; in any other state
            // only the base populate runs.
            if (PluginState != PluginState.InitializedVisible && PluginState != PluginState.InitializedHidden)
                return;

            ProcessingText = string.Empty;
            // Cancels queued loading before the table is cleared, so earlier batches stop adding
            // symbols at their next cancellation check.
            AbortLoadingSymbols();
            positionsTable.ClearAll();
            Processor?.Populate();
            positionsTable.Regroup();
        }
        /// <summary>
        /// The toolbar band is PANEL.Space * 6 high, and the table's top margin is pushed down by
        /// the same amount only while the toolbar is shown. For example, a PANEL.Space of 4 gives a
        /// 24-unit toolbar and a table starting 24 units lower.
        /// </summary>
        protected override void OnLayoutUpdated()
        {
            base.OnLayoutUpdated();
            if (positionsTable != null)
                positionsTable.Layout.Margin = NonClientMargin.AddTop(ShowWatchlistToolbar ? PANEL.Space * 6 : 0);
            // While the toolbar is hidden its layout is left as it is and only the table margin
            // drops to the plain non-client margin.
            if (toolBarRenderer != null && ShowWatchlistToolbar)
            {
                toolBarRenderer.Layout.Margin = NonClientMargin;
                toolBarRenderer.Layout.VerticalAlignment = NativeVerticalAlignment.Top;
                toolBarRenderer.Layout.Height = PANEL.Space * 6;
            }
        }
        /// <summary>
        /// Every member is null-checked so Localize can run before Initialize has built the table
        /// and menu entries.
        /// </summary>
        public override void Localize()
        {
            base.Localize();
            if (positionsTable != null)
            {
                positionsTable.Localize(PluginInfo.FolderName);
                positionsTable.NoDataMessage = loc._("No symbols to show");
                positionsTable.NoDataComment = loc._("Add some symbols to watch them");
            }
            if (addSymbolsMenuItem != null) addSymbolsMenuItem.Text = loc._("Add symbols");
            if (removePaperMenuItem != null) removePaperMenuItem.Text = loc._("Remove selected");
            if (clearAllMenuItem != null) clearAllMenuItem.Text = loc._("Clear all");
            if (resetStrategyIdMenuItem != null) resetStrategyIdMenuItem.Text = loc._("Reset order number");
        }
        /// <summary>
        /// Builds on the base settings. It adds a "General" group (interest rate, IV price, pricing
        /// model, order delay), then the table's settings, the toolbar and lock switches, and a
        /// read-only group holding the processor's own settings. The getter reads Processor and
        /// processor, so it needs an initialized panel.
        /// </summary>
        public override IList<SettingItem> Settings
        {
            get
            {
                var settings = base.Settings;

                List<SettingItem> generalSettings = new List<SettingItem>
                {
                    new SettingItemDouble("InterestRate", Processor.InterestRatePercent * 100.0)
                    {
                        Increment = 0.01,
                        Minimum = 0,
                        DecimalPlaces = 2,
                        Text = loc._("Interest rate, %")
                    },
                    new SettingItemSelectorLocalized("IVCalculationPrice", new SelectItem(string.Empty, (int)Processor.IVCalculationPrice),
                        new List<SelectItem>
                        {
                            new SelectItem(loc._("Bid"),          (int)OptionPriceType.Bid),
                            new SelectItem(loc._("Ask"),          (int)OptionPriceType.Ask),
                            new SelectItem(loc._("Last"),         (int)OptionPriceType.Last),
                            new SelectItem(loc._("(Bid+Ask)/2"),  (int)OptionPriceType.Mid)
                        })
                    {
                        Text = loc._("IV calculation price"),
                    },
                    new SettingItemSelectorLocalized("PricingModel", new SelectItem(string.Empty, (int)Processor.PricingModel.Type),
                        new List<SelectItem>
                        {
                            new SelectItem(loc._("Black Scholes"),      (int)PriceModels.BlackScholes),
                            new SelectItem(loc._("Connection based"),   (int)PriceModels.ConnectionBased),
                        })
                    {
                        Text = loc._("Pricing model"),
                    },
                    new SettingItemInteger("PlacingOrdersDelay", PlacingOrdersDelay)
                    {
                        Text = loc._("Delay between orders placing, ms"),
                        Minimum = 1,
                        Increment = 1,
                    },
                };

                settings.Add(new SettingItemGroup("General", generalSettings));

                settings.AddRange(positionsTable.Settings);
                settings.Add(new SettingItemBoolean("ShowWatchlistToolbar", ShowWatchlistToolbar)
                {
                    Text = loc._("Show toolbar"),
                    SortIndex = 150,
                });
                settings.Add(new SettingItemBoolean("LockWatchlist", LockWatchlist)
                {
                    Text = loc._("Locked"),
                    SortIndex = 200,
                });
                settings.Add(new SettingItemGroup("ProcessorSettingsGroup", processor.Settings)
                {
                    VisibilityMode = VisibilityMode.ReadOnly
                });
                return settings;
            }
            // The button codes are captured before anything is applied and compared at the end. If
            // applying these settings changed any of the three codes, every row is refreshed so
            // captions and actions match.
            set
            {
                base.Settings = value;
                positionsTable.Settings = value;

                var buttonsHash = string.Join(",", buttonActions.Select(i => i.Code).ToArray());

                // The processor group is optional; when present its list replaces
                // processor.Settings.
                var item = value.GetItemByName("ProcessorSettingsGroup") as SettingItemGroup;
                if (item != null) processor.Settings = item.Value as List<SettingItem>;

                // Converts the shown percent back to the processor's value, for example 5.00
                // becomes 0.05.
                if (value.GetItemByPath("General", "InterestRate") is SettingItemDouble interestRate)
                    Processor.InterestRatePercent = (double)interestRate.Value / 100.0;

                if (value.GetItemByPath("General", "IVCalculationPrice") is SettingItemSelectorLocalized priceType)
                    Processor.IVCalculationPrice = (OptionPriceType)(int)((SelectItem)priceType.Value).Value;

                if (value.GetItemByPath("General", "PricingModel") is SettingItemSelectorLocalized pricingModel)
                    Processor.PricingModel = PriceModel.CreateModel((PriceModels)(int)((SelectItem)pricingModel.Value).Value);

                if (value.GetItemByPath("General", "PlacingOrdersDelay") is SettingItemInteger pod)
                    PlacingOrdersDelay = (int)pod.Value;

                // The toolbar and lock switches are looked up by name at the top level; if either
                // is missing, the current state stays as it is.
                var hash = new SettingsHolder(value);
                if (hash.TryGetValue("ShowWatchlistToolbar", out var toolbarItem))
                    ShowWatchlistToolbar = (bool)toolbarItem.Value;
                if (hash.TryGetValue("LockWatchlist", out var lockItem))
                    LockWatchlist = (bool)lockItem.Value;

                if (buttonsHash != string.Join(",", buttonActions.Select(i => i.Code).ToArray()))
                    positionsTable.UpdateAllItems();
            }
        }
        /// <summary>
        /// Before a row is built, a fake symbol is swapped for the real one through its create
        /// info, and the account is always set to that symbol's default account. The row gets the
        /// processor's additional data for the request's UniqueIdHash and the shared button
        /// actions.
        /// </summary>
        internal override PaperPositionTableItem CreatePaperPositionTableItem(PaperModifyRequest request)
        {
            if (request.Symbol.State == BusinessObjectState.Fake)
                request.Symbol = Core.Instance.GetSymbol(request.Symbol.CreateInfo());
            request.Account = request.Symbol.GetDefaultAccount();

            return new OptionWatchlistPaperTableItem(request, processor.GetAdditionalItem(request.UniqueIdHash), buttonActions);
        }
        /// <summary>
        /// Teardown runs in this order: dispose the toolbar, unsubscribe the processor, cancel
        /// queued loading, then stop the load queue before base disposal.
        /// </summary>
        public override void Dispose()
        {
            if (toolBarRenderer != null)
            {
                toolBarRenderer.Dispose();
                toolBarRenderer = null;
            }
            processor.Unsubscribe();
            AbortLoadingSymbols();
            taskLoadProcessor.Stop();
            base.Dispose();
        }
        /// <summary>
        /// Runs before the context menu opens. Add and clear-all are blocked while locked, and
        /// clear-all also needs at least one row. The exclude and ungroup strategy entries are
        /// always disabled here. Creating a custom strategy is allowed only when no strategy
        /// request is selected, and resetting order numbers only when at least one is.
        /// </summary>
        protected override void UpdateContextItemsState()
        {
            base.UpdateContextItemsState();
            lockPanelMenuItem.Text = LockWatchlist ? loc._("Unlock panel") : loc._("Lock panel");
            addSymbolsMenuItem.Enabled = !LockWatchlist;
            clearAllMenuItem.Enabled = positionsTable.RowsArray.Count > 0 && !LockWatchlist;
            excludeFromStrategyMenuItem.Enabled = false;
            ungroupStrategyMenuItem.Enabled = false;

            var selection = GetSelectedStrategyRequests();
            createCustomStrategyMenuItem.Enabled = selection.Count == 0;
            resetStrategyIdMenuItem.Enabled = selection.Count > 0;
        }
        /// <summary>
        /// Collects the connection id of every paper request, one per distinct id, and reports them
        /// with the ExcludeConnections behaviour.
        /// </summary>
        public override ConnectionDependency GetConnectionStateDependency()
        {
            List<string> ids = new List<string>();
            foreach (PaperModifyRequest r in processor?.PaperManager?.Requests)
                ids.Add(r.ConnectionId);

            return new ConnectionDependency
            {
                Behavior = ConnectionDependencyBehavior.ExcludeConnections,
                DependentConnectionsIds = ids.Distinct().ToArray()
            };
        }

        /// <summary>
        /// Formats the total cell of a group row. A missing group or one with no child rows shows
        /// nothing. Greek totals use the value passed in, the market value and other columns print
        /// it with two decimals, and the remaining cases recompute the total from the child rows.
        /// The first child's symbol always does the formatting.
        /// </summary>
        protected override string PositionsTable_TableFormatTotal(double value, int column, TableGroupRow groupRow)
        {
            if (groupRow == null || groupRow.ChildRows.Count == 0)
                return string.Empty;

            switch (column)
            {
                case idOptionDelta:
                case idDollarDelta:
                case idGamma:
                case idDollarGamma:
                case idDollarGamma1pct:
                    return OptionAnalyticsUtils.FormatGreek(value);
                case idRequestPnl:
                case idRequestPnlUnrealized:
                case idPnlIntervalPct:
                case idBreakEvenPointsPct:
                case idResidualIntrinsicValue:
                    // Sums quantity times cell value over the children, skipping rows whose
                    // quantity or value is not a double and values that are NaN. For example, rows
                    // (2, 1.5) and (-1, 3) total 0. P&L and residual intrinsic value are formatted
                    // as a price, the others as a quantity.
                    var per100 = column == idRequestPnl || column == idResidualIntrinsicValue;
                    var sum = 0d;
                    foreach (TableRow row in groupRow.ChildRows)
                    {
                        var objq = row.cells[PaperModifyRequestHelper.idQuantity].Value;
                        if (objq is double quantity)
                        {
                            var obj = row.cells[column].Value;
                            if (obj is double val)
                            {
                                if (!double.IsNaN(val))
                                    sum += quantity * val;
                            }
                        }
                    }
                    return per100
                        ? groupRow.ChildRows[0]
                                                        .item
                                                        .CurrentSymbol
                                                        .FormatPrice(sum)
                        : groupRow.ChildRows[0]
                                                        .item
                                                        .CurrentSymbol
                                                        .FormatQuantity(sum, Application.Instance.NeedDisplayQuantityInLots(groupRow.ChildRows[0].item.CurrentSymbol.SymbolType), TestAndRealPositionColumnDefinition.AbbreviateVolumes);
                // Uses absolute quantities and needs a side on each row. For the cost column the
                // total is the sum of Buy cost × |qty| minus the sum of Sell realized-P&L × |qty|.
                // For the realized column it is the sum of Buy realized × |qty| minus the sum of
                // Sell cost × |qty|. For example, a Buy row of |qty| 2 and cost 1.5 plus a Sell
                // row of |qty| 1 and realized 0.5 gives a cost total of 2.5.
                case idCost:
                case idRequestPnlRealized:
                    var realizedSum = 0d;
                    var unrealizedSum = 0d;
                    foreach (TableRow row in groupRow.ChildRows)
                    {
                        var objq = row.cells[PaperCellModel.idSide].Value;
                        if (objq is Side side)
                        {
                            var objq1 = row.cells[PaperModifyRequestHelper.idQuantity].Value;
                            if (objq1 is double quantity)
                            {
                                if (!double.IsNaN(quantity))
                                {
                                    quantity = Math.Abs(quantity);

                                    var objq2 = row.cells[idCost].Value;
                                    if (objq2 is double obj0)
                                    {
                                        if (!double.IsNaN(obj0))
                                        {
                                            if (column == idCost && side == Side.Buy)
                                                realizedSum += obj0 * quantity;
                                            else if (column == idRequestPnlRealized && side == Side.Sell)
                                                unrealizedSum += obj0 * quantity;
                                        }
                                    }

                                    var objq3 = row.cells[idRequestPnlRealized].Value;
                                    if (objq3 is double obj1)
                                    {
                                        if (!double.IsNaN(obj1))
                                        {
                                            if (column == idCost && side == Side.Sell)
                                                unrealizedSum += obj1 * quantity;
                                            else if (column == idRequestPnlRealized && side == Side.Buy)
                                                realizedSum += obj1 * quantity;
                                        }
                                    }
                                }
                            }
                        }
                    }
                    var advancedSum = realizedSum - unrealizedSum;
                    return groupRow.ChildRows[0].item.CurrentSymbol.FormatPrice(advancedSum);

                // Rows with a non-NaN break-even value add its absolute value; those that also
                // have a non-NaN quantity add the absolute quantity. The sign of the result comes
                // from the last row where both values are non-zero.
                case idBreakEvenPoints:
                    var quantitySum = 0d;
                    var quantityAbsSum = 0d;
                    var sign = 1d;
                    foreach (TableRow row in groupRow.ChildRows)
                    {
                        var objp = row.cells[idBreakEvenPoints].Value;
                        if (objp is double point)
                        {
                            if (!double.IsNaN(point))
                            {
                                quantityAbsSum = Math.Abs(quantityAbsSum) + Math.Abs(point);
                                var objq = row.cells[PaperModifyRequestHelper.idQuantity].Value;
                                if (objq is double quantity)
                                {
                                    if (!double.IsNaN(quantity))
                                    {
                                        quantitySum = Math.Abs(quantitySum) + Math.Abs(quantity);

                                        if (quantity != 0 && point != 0)
                                            sign = point / quantity;
                                    }
                                }
                            }
                        }
                    }
                    double prc;
                    // With no usable rows the total is 1. Otherwise it is the ratio of the two
                    // sums with that sign. For example, points 10 and 20 with quantities 1 and -1
                    // give 30 / 2 = 15, and the last sign of 20 / -1 makes it -15.
                    if (quantityAbsSum == 0 && quantitySum == 0) prc = 1d;
                    else prc = quantityAbsSum / quantitySum * (sign < 0 ? -1 : 1);
                    var tmpSymbol = groupRow.ChildRows[0].item.CurrentSymbol;
                    return tmpSymbol.FormatQuantity(prc, Application.Instance.NeedDisplayQuantityInLots(tmpSymbol.SymbolType), TestAndRealPositionColumnDefinition.AbbreviateVolumes);
                case idMarketValue:
                    return value.ToString("N2");
                default:
                    return value.ToString("N2");
            }
        }
        /// <summary>
        /// Edits change nothing in the watchlist while it is locked. A comment edit is stored on
        /// the processor's additional data for the request and the row refreshes. A value typed
        /// into the modify cell becomes the new trading quantity and is sent to the processor as a
        /// Replace.
        /// </summary>
        protected override void PositionsTable_AfterEditItem(object sender, TableItem item, int index, object value, int comboIndex)
        {
            base.PositionsTable_AfterEditItem(sender, item, index, value, comboIndex);
            if (LockWatchlist)
                return;

            if (!(item is OptionWatchlistPaperTableItem it))
                return;

            if (index == PaperModifyRequestHelper.idComment)
            {
                processor.GetAdditionalItem(it.Request.UniqueIdHash).Comment = value.ToString();
                item.OnUpdate();
            }
            else if (index == idGpModifyButton)
            {
                ProcessRequestUpdateQuantity(it.Request, Convert.ToDouble(value));
                processor.ProcessPaper(it.Request, ProcessPaperAction.Replace);
            }
        }
        /// <summary>
        /// A per-row chart, depth or sales button runs its column's action on the row's symbol, but
        /// only if the row exposes a non-null current symbol.
        /// </summary>
        protected override void PositionsTable_AfterButtonItem(TableItem item, int index)
        {
            base.PositionsTable_AfterButtonItem(item, index);
            if (index == idChart || index == idDepth || index == idSales)
            {
                if (positionsTable.columns[index].AdditionalSettings is WatchlistPanelButtonAction action && item is ICurrentSymbol it && it.CurrentSymbol != null)
                    action.Action(it.CurrentSymbol);
            }
        }
        /// <summary>
        /// Handles group-row buttons. "+/-" opens a small menu that steps each leg's quantity.
        /// Chart, depth and sales open a view of the strategy's synthetic symbol. Buy and Sell
        /// place every request of the group as paper orders. Any other column goes to the base
        /// handler.
        /// </summary>
        protected override void ProcessGroupRowButtonItemHandler(TableGroupRow groupRow, int columnIndex)
        {
            if (idGpModifyButton == columnIndex)
            {
                var items = GetPapersByGroupID(groupRow.GroupValue);
                var cm = new NativeContextMenu();
                cm.Items.Add(new NativeMenuItem
                {
                    Text = loc._("+"),
                    Action = (NativeMenuItem i) =>
                    {
                        foreach (var r in items)
                        {
                            // One step is the symbol's lot step for a standalone request and the
                            // request's absolute Quantity (one strategy unit) for a strategy leg.
                            var minLotStep = string.IsNullOrEmpty(r.Request.StrategyId) ? r.Request.Symbol.LotStep : Math.Abs(r.Request.Quantity);
                            // "+" moves away from zero by one step. With a step of 1, a trading
                            // quantity of 2 becomes 3, and -2 becomes -3 because it is below the
                            // step.
                            if (r.Request.TradingQuantity >= minLotStep)
                                ProcessRequestUpdateQuantity(r.Request, r.Request.TradingQuantity + minLotStep);
                            else if (r.Request.TradingQuantity < minLotStep)
                                ProcessRequestUpdateQuantity(r.Request, r.Request.TradingQuantity - minLotStep);
                            r.OnUpdate();
                        }
                        positionsTable.UpdateDisplayedRows();
                        return;
                    },
                    ClickType = NativeMenuClickType.AfterClose
                });
                cm.Items.Add(new NativeMenuItem
                {
                    Text = loc._("-"),
                    Action = (NativeMenuItem i) =>
                    {
                        foreach (var r in items)
                        {
                            var minLotStep = string.IsNullOrEmpty(r.Request.StrategyId) ? r.Request.Symbol.LotStep : Math.Abs(r.Request.Quantity);
                            // "-" moves toward zero by one step but never enters the band within
                            // one step of zero. With a step of 1, 3 becomes 2 and -3 becomes -2,
                            // while 1 or -1 stays unchanged.
                            if (r.Request.TradingQuantity > minLotStep)
                                ProcessRequestUpdateQuantity(r.Request, r.Request.TradingQuantity - minLotStep);
                            else if (r.Request.TradingQuantity < -minLotStep)
                                ProcessRequestUpdateQuantity(r.Request, r.Request.TradingQuantity + minLotStep);
                            r.OnUpdate();
                        }
                        positionsTable.UpdateDisplayedRows();
                        return;
                    },
                    ClickType = NativeMenuClickType.AfterClose
                });
                // The menu opens 70 units above the mouse so it sits over the clicked button.
                cm.Position = new Point(Window.Mouse.Position.X, Window.Mouse.Position.Y - 70);
                ShowContextMenu(cm);
                return;
            }
            else if (idGpChartButton == columnIndex || idGpDepthButton == columnIndex || idGpSalesButton == columnIndex)
            {
                // Works only for a strategy group that the processor knows by its StrategyId. The
                // synthetic symbol is found by the name the processor generates for that group; if
                // any step fails nothing happens and the base handler is not called.
                if (positionsTable.columns[columnIndex].AdditionalSettings is WatchlistPanelButtonAction action)
                {
                    var requests = GetPapersByGroupID(groupRow.GroupValue);
                    if (requests.Count > 0 && !string.IsNullOrEmpty(requests[0].Request.StrategyId) && processor.StrategyGroupsByIDs.TryGetValue(requests[0].Request.StrategyId, out var g))
                    {
                        var syn = processor.GenerateSyntheticName(g);
                        var synthetic = Core.Instance.Synthetics.FirstOrDefault(s => s.Name == syn);
                        if (synthetic != null)
                        {
                            action.Action(synthetic);
                            return;
                        }
                    }
                }
            }
            else if (idGpAddDeleteButton == columnIndex || idGpSideButton == columnIndex)
            {
                var requests = GetPapersByGroupID(groupRow.GroupValue);
                if (requests != null)
                {
                    // The Sell button inverts each request's side and takes the requests in the
                    // reverse of the Buy button's order by side.
                    var invertSide = idGpSideButton == columnIndex;

                    var sorted_requests = invertSide ? requests.OrderByDescending(i => i.Request.Side).ToList() : requests.OrderBy(i => i.Request.Side).ToList();

                    // The whole loop runs on a background task so the UI is not blocked by the
                    // pauses. Each placement starts its own task, so placements overlap, and the
                    // pause comes between starts. With three requests and a delay of 10 ms there
                    // are two pauses, 20 ms in all.
                    Task.Factory.StartNew(() =>
                    {
                        for (int i = 0; i < sorted_requests.Count; i++)
                        {
                            var it = sorted_requests[i];
                            Task.Factory.StartNew(() => ////@do it simultaneously to speed up result display
                            {
                                processor?.PlacePaper(it.Request, invertSide);
                            });
                            if (PlacingOrdersDelay >= 10)
                                if (i != sorted_requests.Count - 1)
                                    Thread.Sleep(PlacingOrdersDelay);
                        }
                    });
                }
            }
            else
                base.ProcessGroupRowButtonItemHandler(groupRow, columnIndex);
        }
        /// <summary>
        /// After the base flips the side, the trading quantity's sign is made to match: positive
        /// for Buy, negative for Sell. For example, a Sell with trading quantity 3 ends at -3.
        /// </summary>
        protected override void ProcessRequestSideReverseHandler(PaperModifyRequest request)
        {
            base.ProcessRequestSideReverseHandler(request);
            if (request.Side == Side.Buy)
                request.TradingQuantity = Math.Abs(request.TradingQuantity);
            else if (request.Side == Side.Sell)
                request.TradingQuantity = -(Math.Abs(request.TradingQuantity));
        }
        /// <summary>
        /// Side always follows the sign of the new trading quantity. Only standalone requests go on
        /// to the base update; strategy legs keep just the new trading quantity and side.
        /// </summary>
        protected override void ProcessRequestUpdateQuantity(PaperModifyRequest request, double value)
        {
            request.TradingQuantity = value;
            request.Side = OptionAnalyticsUtils.GetSideByQuantity(value);
            if (string.IsNullOrEmpty(request.StrategyId))
                base.ProcessRequestUpdateQuantity(request, value);
        }
        /// <summary>
        /// Sets up the quick editors of a row. Comments are always editable in a text box that
        /// applies on each input. Standalone requests get a numeric quantity box stepped by the
        /// symbol's MinLot, while strategy legs get no editor on the modify, quantity and side
        /// cells. The three view buttons are coloured from buttonActions.
        /// </summary>
        protected override void InitializeRowEditingInfo(TableRow row, PaperModifyRequest obj)
        {
            base.InitializeRowEditingInfo(row, obj);
            row.cells[PaperModifyRequestHelper.idComment].ReadOnly = false;
            row.cells[PaperModifyRequestHelper.idComment].QuickTableEditingInfo = new TableEditingInfo
            {
                ControlType = ControlType.TextBox,
                Settings = new SettingItemString("Comment", string.Empty) { ApplyOnEachInput = true }
            };
            if (obj.StrategyId != null)
            {
                row.cells[idGpModifyButton].ReadOnly = false;
                row.cells[idGpModifyButton].QuickTableEditingInfo = null;
            }
            else
            {
                row.cells[idGpModifyButton].ReadOnly = false;
                row.cells[idGpModifyButton].QuickTableEditingInfo = new TableEditingInfo
                {
                    ControlType = ControlType.TextBox,
                    Settings = new SettingItemDouble(string.Empty, 0)
                    {
                        Increment = obj.Symbol.MinLot,
                        DecimalPlaces = CoreMath.GetValuePrecision((decimal)obj.Symbol.MinLot),
                        UseTradingNumeric = true,
                    }
                };
            }
            // Every row gets these three button editors. Act_ButtonColorChanged and
            // CheckButtonActionTradingEnability later change them in place, and the latter
            // dereferences them without a null check.
            row.cells[idGpChartButton].ReadOnly = false;
            row.cells[idGpChartButton].QuickTableEditingInfo = new TableEditingInfo
            {
                ControlType = ControlType.Button,
                ButtonColor = buttonActions[0].ButtonColor
            };
            row.cells[idGpDepthButton].ReadOnly = false;
            row.cells[idGpDepthButton].QuickTableEditingInfo = new TableEditingInfo
            {
                ControlType = ControlType.Button,
                ButtonColor = buttonActions[1].ButtonColor
            };
            row.cells[idGpSalesButton].ReadOnly = false;
            row.cells[idGpSalesButton].QuickTableEditingInfo = new TableEditingInfo
            {
                ControlType = ControlType.Button,
                ButtonColor = buttonActions[2].ButtonColor
            };
            if (obj.StrategyId != null)
            {
                row.cells[PaperModifyRequestHelper.idQuantity].ReadOnly = false;
                row.cells[PaperModifyRequestHelper.idQuantity].QuickTableEditingInfo = null;
            }

            if (obj.StrategyId != null)
            {
                row.cells[PaperModifyRequestHelper.idSide].ReadOnly = false;
                row.cells[PaperModifyRequestHelper.idSide].QuickTableEditingInfo = null;
            }

            // Attaches the processor's additional data for this request to the row item when the
            // processor has any.
            if (row.item is OptionWatchlistPaperTableItem optionWatchlistPaperTableItem)
            {
                var additional = processor.GetAdditionalItem(obj.UniqueIdHash);
                if (additional != null)
                    optionWatchlistPaperTableItem.AdditionalInfo = additional;
            }

            // Buy and Sell act only from the group row, so their per-row cells have no editor.
            row.cells[idGpAddDeleteButton].ReadOnly = false;
            row.cells[idGpAddDeleteButton].QuickTableEditingInfo = null;
            row.cells[idGpSideButton].ReadOnly = false;
            row.cells[idGpSideButton].QuickTableEditingInfo = null;
        }
        /// <summary>
        /// Group-row captions: the three view buttons show their action's localized code, Buy and
        /// Sell are upper-cased, and the modify button shows "+/-".
        /// </summary>
        protected override object PositionsTable_GetValueForGroupRowEditingInfo(TableGroupRow groupRow, int columnIndex)
        {
            if (idGpChartButton == columnIndex)
                return buttonActions[0].LocalizedCode;
            else if (idGpDepthButton == columnIndex)
                return buttonActions[1].LocalizedCode;
            else if (idGpSalesButton == columnIndex)
                return buttonActions[2].LocalizedCode;
            else if (idGpAddDeleteButton == columnIndex)
                return loc._("Buy").ToUpper();
            else if (idGpSideButton == columnIndex)
                return loc._("Sell").ToUpper();
            else if (idGpModifyButton == columnIndex)
                return "+/-";
            return base.PositionsTable_GetValueForGroupRowEditingInfo(groupRow, columnIndex);
        }
        protected override bool PositionsTable_AllowGroupRowEditingInfo(TableGroupRow groupRow, int columnIndex)
        {
            // The view buttons appear only on groups that contain at least one strategy item.
            // Quantity editing on a group row is allowed only for the group whose value is exactly
            // "#99999999 Paper positions".
            if (idGpChartButton == columnIndex || idGpDepthButton == columnIndex || idGpSalesButton == columnIndex)
                return GetPapersByGroupID(groupRow.GroupValue).Any(i => i.IsStrategyItem);
            else if (idGpAddDeleteButton == columnIndex)
                return true;
            else if (idGpSideButton == columnIndex)
                return true;
            else if (idGpModifyButton == columnIndex)
                return true;
            else if (PaperModifyRequestHelper.idQuantity == columnIndex)
                return groupRow.GroupValue == "#99999999 Paper positions";

            return base.PositionsTable_AllowGroupRowEditingInfo(groupRow, columnIndex);
        }

        private void AddSymbolsMenuItemClick(NativeMenuItem item) => ShowSymbolLookup();
        /// <summary>
        /// Queued symbol loading is cancelled first, so no batch adds rows after the processor has
        /// cancelled all paper requests.
        /// </summary>
        private void ClearAllMenuItemClick(NativeMenuItem item)
        {
            AbortLoadingSymbols();
            Processor?.CancelAllPaper();
        }
        /// <summary>
        /// Pushes the new colours onto the button editors of existing rows; rows created later read
        /// them in InitializeRowEditingInfo. Failures are logged rather than thrown back into the
        /// button action.
        /// </summary>
        private void Act_ButtonColorChanged()
        {
            try
            {
                foreach (var row in positionsTable.RowsArray)
                {
                    if (row.cells[idGpChartButton].QuickTableEditingInfo != null)
                        row.cells[idGpChartButton].QuickTableEditingInfo.ButtonColor = buttonActions[0].ButtonColor;

                    if (row.cells[idGpDepthButton].QuickTableEditingInfo != null)
                        row.cells[idGpDepthButton].QuickTableEditingInfo.ButtonColor = buttonActions[1].ButtonColor;

                    if (row.cells[idGpSalesButton].QuickTableEditingInfo != null)
                        row.cells[idGpSalesButton].QuickTableEditingInfo.ButtonColor = buttonActions[2].ButtonColor;
                }

                positionsTable.BGIsDirty();
            }
            catch (Exception exception)
            {
                Core.Instance.Loggers.Log(exception);
            }
        }
        /// <summary>
        /// Captions come from the actions' codes, so every item is refreshed and the table redrawn;
        /// failures are logged.
        /// </summary>
        private void Act_ButtonTextChanged()
        {
            try
            {
                positionsTable.UpdateAllItems();
                positionsTable?.BGIsDirty();
            }
            catch (Exception exception)
            {
                Core.Instance.Loggers.Log(exception);
            }
        }
        /// <summary>
        /// Rechecks each row's button visibility, since the new code may change whether trading has
        /// to be allowed for the buttons to be drawn; failures are logged.
        /// </summary>
        private void ButtonAction_CodeChanged()
        {
            try
            {

                for (int i = 0; i < positionsTable.RowsArray.Count; i++)
                    CheckButtonActionTradingEnability(positionsTable.RowsArray[i]);
                positionsTable.BGIsDirty();
            }
            catch (Exception exception)
            {
                Core.Instance.Loggers.Log(exception);
            }
        }
        /// <summary>
        /// Queues one batch for the given symbols, with the cancellation token captured now. Each
        /// symbol becomes a one-MinLot request: the side comes from the quantity's sign, the order
        /// type is the first allowed market type (or none), and the price is ask or bid for options
        /// by side and last price for other types, with NaN replaced by 0. Each request is added to
        /// the processor with Increment.
        /// </summary>
        private void AddSymbols(Symbol[] symbols)
        {
            var t = cts.Token;
            taskLoadProcessor.Push(() =>
            {
                for (int i = 0; i < symbols.Length; i++)
                {
                    // Cancellation is checked once per symbol, so a running batch stops before its
                    // next symbol, and UpdateTitle still runs afterwards.
                    if (t.IsCancellationRequested)
                        break;
                    // Progress counts from one: five symbols show "(1/5)" up to "(5/5)".
                    ProcessingText = $"{loc._("Loading symbols")} ({i + 1}/{symbols.Length})";
                    var request = new PaperModifyRequest
                    {
                        Symbol = Core.Instance.GetSymbol(symbols[i].CreateInfo()),
                    };
                    request.Quantity = request.Symbol.MinLot;
                    request.TradingQuantity = request.Symbol.MinLot;
                    request.Side = OptionAnalyticsUtils.GetSideByQuantity(request.Quantity);
                    request.OrderTypeId = request.Symbol.GetAlowedOrderTypes(OrderTypeUsage.Order)?.FirstOrDefault(x => x.Behavior == OrderTypeBehavior.Market)?.Id;
                    if (request.Symbol.SymbolType == SymbolType.Option)
                        request.Price = request.Side == Side.Buy ? request.Symbol.Ask : request.Symbol.Bid;
                    else
                        request.Price = request.Symbol.Last;
                    if (double.IsNaN(request.Price))
                        request.Price = 0;
                    Processor?.ProcessPaper(request, ProcessPaperAction.Increment);
                }
                UpdateTitle();
                // The text is cleared only when no other batch is waiting, so a following batch
                // keeps showing its own progress.
                if (taskLoadProcessor.QueueDepth == 0)
                    ProcessingText = string.Empty;
            });
        }
        /// <summary>
        /// Cancelling and then replacing the source gives later AddSymbols calls a fresh token,
        /// while batches already queued hold the cancelled one and stop at their next check.
        /// </summary>
        private void AbortLoadingSymbols()
        {
            cts?.Cancel();
            cts = new CancellationTokenSource();
        }
        /// <summary>
        /// Only watchlist rows are dragged out, as copies of their requests with the real symbol
        /// and with StrategyId and TestRealTableRowId cleared; other dragged objects are dropped
        /// from the list.
        /// </summary>
        private void PositionsTable_OnDoDragDrop(object[] obj)
        {
            var l = new List<object>();
            foreach (var o in obj)
                if (o is OptionWatchlistPaperTableItem it)
                    l.Add(new PaperModifyRequest(it.Request)
                    {
                        Symbol = Core.Instance.GetSymbol(it.Request.Symbol.CreateInfo()),
                        StrategyId = null,
                        TestRealTableRowId = null,
                    });
            DoDragDrop(l.ToArray());
        }

        /// <summary>
        /// Drops are ignored while the panel is locked or when they carry no data. A dropped paper
        /// request with a symbol is added to the processor at once with Increment. Any other object
        /// with a current symbol is collected, and the collected symbols are loaded together as one
        /// queued batch.
        /// </summary>
        public override void OnDragDrop(NativeDragEventArgs ev)
        {
            if (LockWatchlist)
                return;

            if (ev.Data == null)
                return;

            List<Symbol> symbols = new List<Symbol>();
            for (int i = 0; i < ev.Data.Length; i++)
            {
                var obj = ev.Data[i];
                if (!(obj is ICurrentSymbol symbol))
                    continue;
                if (symbol is PaperModifyRequest request && request.Symbol != null)
                {
                    Processor.ProcessPaper(request, ProcessPaperAction.Increment);
                    continue;
                }
                if (symbol.CurrentSymbol != null)
                    symbols.Add(symbol.CurrentSymbol);
            }
            if (symbols.Count > 0)
                AddSymbols(symbols.ToArray());
        }
        /// <summary>
        /// Extends the base list so paper requests and any object exposing a current symbol can be
        /// dropped here.
        /// </summary>
        protected override List<Type> DragDropSupportedTypes
        {
            get
            {
                var result = base.DragDropSupportedTypes;
                result.Add(typeof(PaperModifyRequest));
                result.Add(typeof(ICurrentSymbol));
                return result;
            }
        }

        #endregion
        
        /// <summary>
        /// Runs on the window thread and opens the symbol lookup below the panel, offset one
        /// PANEL.Space right and eleven down from the window's top-left corner, with multiple
        /// selection and an empty search. The chosen symbols come back through the callback into
        /// AddSymbols, and a null list adds nothing.
        /// </summary>
        private void ShowSymbolLookup() => Window.InvokeAsync(() =>
        {
            var callback = new Action<IList<Symbol>>(symbols =>
            {
                if (symbols == null)
                    return;
                AddSymbols(symbols.ToArray());
            });

            var windowPosition = Window.Bounds;
            var posesneed = new Point(windowPosition.Left + PANEL.Space, windowPosition.Top + PANEL.Space * 11);

            var paramss = new PluginParameters()
                .Add("CALLBACK", callback)
                .Add("WINDOW_POSITION_TYPE", NativeWindowDefaultPositionType.UnderChild)
                .Add("POSITION", posesneed)
                .Add("SearchRequest", string.Empty)
                .Add("SelectionMode", SelectionMode.Multiple);

            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
            {
                Name = "SymbolsLookupPlugin",
                Parameters = paramss
            });

            return true;
        });

        /// <summary>
        /// Decides for each view button whether it is drawn. A button is drawn when its action does
        /// not require trading and the symbol is not fake, or whenever creating an order for the
        /// symbol is allowed. Without a symbol argument, the row's own symbol is used.
        /// </summary>
        private void CheckButtonActionTradingEnability(TableRow row, Symbol symbol = null)
        {
            if (symbol == null)
                if (row.item is OptionWatchlistPaperTableItem optionWatchlistPaperTableItem)
                    symbol = optionWatchlistPaperTableItem.CurrentSymbol;
            bool symbolStatus = TradingOperations.IsAllowed(TradingOperation.CreateOrder, new TradingOperationParameters { Symbol = symbol }).Status == TradingOperationStatus.Allowed;
            row.cells[idGpChartButton].QuickTableEditingInfo.IsDrawControl = (!buttonActions[0].RequireTradingAllowed && symbol.State != BusinessObjectState.Fake) || symbolStatus;
            row.cells[idGpDepthButton].QuickTableEditingInfo.IsDrawControl = (!buttonActions[1].RequireTradingAllowed && symbol.State != BusinessObjectState.Fake) || symbolStatus;
            row.cells[idGpSalesButton].QuickTableEditingInfo.IsDrawControl = (!buttonActions[2].RequireTradingAllowed && symbol.State != BusinessObjectState.Fake) || symbolStatus;
        }

        /// <summary>
        /// Only Position objects pass this filter.
        /// </summary>
        private bool PositionDataObjectFilter(object dataObject)
        {
            if (!(dataObject is Position))
                return false;
            return true;
        }
        /// <summary>
        /// Scans every row and keeps the watchlist items whose group-column value, turned into
        /// text, equals the group id; each call walks the whole table.
        /// </summary>
        private List<OptionWatchlistPaperTableItem> GetPapersByGroupID(string groupID)
        {
            var items = new List<OptionWatchlistPaperTableItem>();
            foreach (var item in positionsTable.RowsArray)
            {
                var row = item.item as OptionWatchlistPaperTableItem;
                if (row != null && row.GetCellValue(columnChecker.GroupColumnId).Item1.ToString() == groupID)
                    items.Add(row);
            }
            return items;
        }

        #endregion
    }
}
