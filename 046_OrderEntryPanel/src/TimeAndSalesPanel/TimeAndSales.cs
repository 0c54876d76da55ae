/*
 * Shows a tape of trades for one symbol in a table, plus best bid and ask quotes while any quote
 * column is visible, either live or for a chosen history range. Each trade row is colored by where
 * it printed against the last quote, and each quote cell by how it moved. In real-time mode the
 * symbol's NewLast and NewQuote events add rows directly. In history mode ReloadHistory starts a
 * background task that fetches the range in steps, merges trades and quotes by time and adds them
 * the same way. Both paths share prevLastBusinessObject and prevAggregatedRow, which let
 * consecutive matching trades merge into one row by summing sizes. Initialize must run before
 * settings or data mode are applied, because the DataMode setter uses toolbar items that
 * Initialize creates.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Hotkeys;
using TradingPlatform.PresentationLayer.Plugins.Plugins.PluginParameters;
using TradingPlatform.PresentationLayer.Plugins.Renderers;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using TradingPlatform.PresentationLayer.Renderers;
using TradingPlatform.PresentationLayer.Renderers.Table;
using TradingPlatform.PresentationLayer.Renderers.Toolbar;

namespace TimeAndSalesPanel
{
    /// <summary>
    /// Abstract base: subclasses inherit the table setup, event wiring and coloring, and reach the
    /// aggregation state, symbol, toolbar and rollover menu item through the protected members.
    /// </summary>
    public abstract class TimeAndSales : TablePlugin
    {
        /// <summary>
        /// Fixed column positions of the quote fields; cell coloring and the Level 1 visibility
        /// test index the table's columns and cells with them, so they must follow the column order
        /// the table items produce.
        /// </summary>
        private const int BID_COLUMN_INDEX = 5;
        private const int BID_SIZE_COLUMN_INDEX = 6;
        private const int ASK_COLUMN_INDEX = 7;
        private const int ASK_SIZE_COLUMN_INDEX = 8;
        private const int BID_TICK_DIRECTION_COLUMN_INDEX = 10;
        private const int ASK_TICK_DIRECTION_COLUMN_INDEX = 11;

        /// <summary>
        /// Bid and ask of the latest real-time quote. They are kept even while quote rows are
        /// hidden, so trade coloring always compares against the current spread. Both are 0 until
        /// the first quote arrives.
        /// </summary>
        private double previousAsk;
        private double previousBid;

        /// <summary>
        /// The last trade that went into a row, and that row. The next trade merges into them when
        /// NeedAggregate allows, so both are reset whenever the table is cleared from the menu, the
        /// data mode changes or history reloads.
        /// </summary>
        protected TimeAndSalesBusinessObject prevLastBusinessObject;
        protected TableRow prevAggregatedRow;
        /// <summary>
        /// Its default value is the settings entry with value 0, "By symbol default", which makes
        /// ColorTradeRow defer to the symbol's delta calculation type.
        /// </summary>
        protected ColoringScheme coloringScheme;

        private NativeMenuItem clearTableMI;
        private NativeMenuItem refreshTableMI;
        private NativeMenuItem aggregateTradesMI;
        /// <summary>
        /// Submenu whose entries are built each time it opens, from the contracts available for
        /// rollover.
        /// </summary>
        private protected NativeMenuItem rolloverMI;

        private ToolBarRendererButtonItem rangeToolbarItem;
        private ToolBarRendererLabelItem historyLoadingToolbarItem;
        protected DataLatencyObserver dataLatencyObserver;
        private ToolBarRendererSymbolItem symbolController;
        private ToolbarRendererComboBoxItem historyModeController;
        protected Symbol symbol;
        protected ToolBarRenderer toolBarRenderer;

        /// <summary>
        /// One instance is shared by every table item that AddItemToTable creates. Its change event
        /// redraws all items, so editing it through settings or Ctrl+wheel also updates rows
        /// already shown.
        /// </summary>
        private TimeAndSalesPanelCutPriceOptions CutPriceOptions { get; set; }
        
        public IFormattedValueProvider FormattedValueProvider { get; set; }

        private bool aggregateTrades;

        /// <summary>
        /// Setting the master switch also sets all four criteria flags to the same value, so
        /// turning it on enables aggregation by time, price, aggressor and direction at once. The
        /// Settings setter then overrides them one by one.
        /// </summary>
        internal bool AggregateTrades
        {
            set
            {
                AggregateTradesByTime = AggregateTradesByPrice = AggregateTradesByAggressor = AggregateTradesByDirection = aggregateTrades = value;
            }
            get => aggregateTrades;
        }

        #region Settings

        private bool AggregateTradesByTime { get; set; }
        /// <summary>
        /// Largest gap in milliseconds between the previous trade and a new one that still lets
        /// them merge when aggregating by time; Initialize sets it to 1.
        /// </summary>
        public int AggregateTradesTimeDelay { get; private set; }

        private bool AggregateTradesByPrice { get; set; }

        private bool AggregateTradesByAggressor { get; set; }

        private bool AggregateTradesByDirection { get; set; }

        /// <summary>
        /// Built once from the platform culture and shared by all panels. TIME_FORMAT is used in
        /// real-time mode; TIME_DATE_FORMAT prefixes the short date and is used in history mode.
        /// </summary>
        public static string TIME_FORMAT;
        public static string TIME_DATE_FORMAT;

        static TimeAndSales()
        {
            // Appends milliseconds after the seconds field, so a long time pattern of h:mm:ss tt
            // becomes h:mm:ss.fff tt. The alternation tries :ss before :s, so a two-digit seconds
            // field is not split into :s.fff followed by a stray s.
            string timeFormat = System.Text.RegularExpressions.Regex.Replace(Core.Instance.TimeUtils.CultureInfo.DateTimeFormat.LongTimePattern, "(:ss|:s)", "$1.fff");
            TIME_FORMAT = timeFormat;
            TIME_DATE_FORMAT = Core.Instance.TimeUtils.CultureInfo.DateTimeFormat.ShortDatePattern + " " + timeFormat;
        }

        public override System.Drawing.Size DefaultSize
        {
            get
            {
                // Default window is one unit wide and two units tall.
                return new System.Drawing.Size(UnitSize.Width, UnitSize.Height * 2);
            }
        }

        protected override TableItem AssociatedTableItem => new TimeAndSalesTableItem();

        /// <summary>
        /// Fallback colors used until OnThemeChanged replaces them. Rows copy the color at the
        /// moment they are colored, so a later change here only affects rows colored afterwards.
        /// </summary>
        private System.Drawing.Color aboveAskForegroundColor = System.Drawing.Color.FromArgb(255, 128, 128);
        private System.Drawing.Color atAskForegroundColor = System.Drawing.Color.FromArgb(190, 70, 70);
        private System.Drawing.Color atBidForegroundColor = System.Drawing.Color.FromArgb(17, 134, 225);
        private System.Drawing.Color belowBidForegroundColor = System.Drawing.Color.FromArgb(122, 223, 255);
        private System.Drawing.Color betweenSpreadForegroundColor = System.Drawing.Color.FromArgb(205, 205, 205);
        private System.Drawing.Color quotesForegroundColor = System.Drawing.Color.FromArgb(149, 149, 149);
        private System.Drawing.Color downTickForegroundColor = System.Drawing.Color.FromArgb(235, 96, 47);
        private System.Drawing.Color upTickForegroundColor = System.Drawing.Color.FromArgb(55, 219, 186);

        /// <summary>
        /// Time format passed to each new table item; the DataMode setter switches it between the
        /// time-only and the date-and-time format.
        /// </summary>
        protected string TimeFormat = TIME_FORMAT;

        public override IList<SettingItem> Settings
        {
            get
            {
                // Appends this panel's items to the base list; every key added here must match a
                // key the setter below reads back.
                IList<SettingItem> settings = base.Settings;

                // The editor allows 10 to 100000 rows. History mode sets the table's limit to 0
                // directly, outside this range.
                settings.Add(new SettingItemInteger("RowsLimit", table.RowsLimit, 0)
                {
                    Text = loc._("Rows limit"),
                    SortIndex = 11,
                    Minimum = 10,
                    Maximum = 100000
                });

                // Values 0 to 2 are cast straight to ColoringScheme when read back. The first
                // entry's text shows the current symbol's delta type, and shows empty parentheses
                // when no symbol is selected, because the null-conditional chain yields null.
                var coloringSchemeItems = new List<SelectItem> {
                    new SelectItem($"By symbol default ({CurrentSymbol?.GetDeltaCalculationTypeForQuotes().GetDescription()})", 0),
                    new SelectItem(ColoringScheme.ByAggressorFlag.GetDescription() ?? "", 1),
                    new SelectItem(ColoringScheme.ByTickDirection.GetDescription() ?? "", 2)
                };
                // Preselects the entry whose value equals the current scheme; FirstOrDefault
                // yields null if none matches.
                settings.Add(new SettingItemSelectorLocalized("coloringScheme",
                    coloringSchemeItems.FirstOrDefault(i => (ColoringScheme)i.Value == coloringScheme),
                    coloringSchemeItems,
                    0)
                {
                    Text = loc.key("Coloring scheme"),
                    SortIndex = 20
                });

                // Both values are cast to TimeAndSalesPanelAggressorCalculationType when read
                // back; ColorTradeRow only distinguishes CalculateByPanel from everything else.
                var aggressorCalculationItems = new List<SelectItem> { new SelectItem(loc._("Data provider") ?? "", 0),
                            new SelectItem(loc._("Panel calculations") ?? "", 1) };
                settings.Add(new SettingItemSelectorLocalized("AggresorCalculationType",
                    aggressorCalculationItems.FirstOrDefault(i => (TimeAndSalesPanelAggressorCalculationType)i.Value == AggresorCalculationType),
                    aggressorCalculationItems,
                    0)
                {
                    Text = loc.key("Aggressor flag source"),
                    SortIndex = 25
                });

                settings.Add(new SettingItemBoolean("AggregateTrades", AggregateTrades, 0)
                {
                    Text = loc._("Aggregate trades"),
                    SortIndex = 30
                });
                // The four criteria items are shown only while aggregation is on, and the delay
                // only while aggregation by time is on. NeedAggregate treats each enabled
                // criterion as a veto.
                settings.Add(new SettingItemBoolean("AggregateTradesByTime", AggregateTradesByTime, 0)
                {
                    Text = loc._("Aggregate trades by time"),
                    SortIndex = 31,
                    Relation = new SettingItemRelationVisibility("AggregateTrades", [true]),
                });
                // Minimum 1 ms. NeedAggregate refuses only when the gap is strictly greater than
                // this value, so a gap exactly equal to the delay still merges.
                settings.Add(new SettingItemInteger("AggregateTradesDelay", AggregateTradesTimeDelay, 0)
                {
                    Text = loc._("Time Delay, ms"),
                    Minimum = 1,
                    SortIndex = 32,
                    Increment = 1,
                    Relation = new SettingItemRelationVisibility("AggregateTradesByTime", [true])
                });
                settings.Add(new SettingItemBoolean("AggregateTradesByPrice", AggregateTradesByPrice, 0)
                {
                    Text = loc._("Aggregate trades by price"),
                    SortIndex = 33,
                    Relation = new SettingItemRelationVisibility("AggregateTrades", [true]),
                });
                settings.Add(new SettingItemBoolean("AggregateTradesByAggressor", AggregateTradesByAggressor, 0)
                {
                    Text = loc._("Aggregate trades by aggressor"),
                    SortIndex = 34,
                    Relation = new SettingItemRelationVisibility("AggregateTrades", [true]),
                });
                settings.Add(new SettingItemBoolean("AggregateTradesByDirection", AggregateTradesByDirection, 0)
                {
                    Text = loc._("Aggregate trades by direction"),
                    SortIndex = 35,
                    Relation = new SettingItemRelationVisibility("AggregateTrades", [true]),
                });

                settings.Add(new SettingItemBoolean("ShowTableHeader", table.HeaderVisible, 60)
                {
                    Text = loc._("Show table header")
                });

                // Hidden items that store the history range and the data mode with the other
                // settings, so both are restored when the settings are applied again.
                settings.Add(new SettingItemRangeSelector("Range", Range)
                {
                    VisibilityMode = VisibilityMode.NotVisible
                });

                settings.Add(new SettingItemInteger(nameof(DataMode), (int)DataMode, 0)
                {
                    VisibilityMode = VisibilityMode.NotVisible
                });

                // The Hide digits item is shown only while Short price format is on.
                var relationVisibility = new SettingItemRelationVisibility(nameof(CutPriceOptions.CutPrice), [true]);
                settings.Add(new SettingItemBoolean(nameof(CutPriceOptions.CutPrice), CutPriceOptions.CutPrice, 0)
                {
                    Text = loc._("Short price format"),
                    SortIndex = 70,
                });
                settings.Add(new SettingItemInteger(nameof(CutPriceOptions.CutDigitsCount), CutPriceOptions.CutDigitsCount, 0)
                {
                    Text = loc._("Hide digits"),
                    SortIndex = 80,
                    Minimum = 0,
                    Maximum = 100,
                    Increment = 1,
                    Relation = relationVisibility
                });

                // Nests the formatter's own settings as a group, and the setter hands that list
                // back to FormattedValueProvider. Initialize must therefore have created the
                // provider before this getter is read.
                settings.Add(new SettingItemGroup("FormattedValueProviderSI", FormattedValueProvider.GetSettings(10), 0));

                return settings;
            }
            set
            {
                // Base settings are applied first. Each key below is applied only if it is
                // present, so a partial list leaves all other values unchanged.
                base.Settings = value;

                SettingsHolder settingsHolder = new SettingsHolder(value);

                if (settingsHolder.ContainsKey("RowsLimit"))
                {
                    table.RowsLimit = (int)settingsHolder["RowsLimit"].Value;
                }
                if (settingsHolder.TryGetValue("coloringScheme", out var item3) && item3.Value is SelectItem selectItem1)
                {
                    coloringScheme = (ColoringScheme)selectItem1.Value;
                }
                if (settingsHolder.TryGetValue("AggresorCalculationType", out var item4) && item4.Value is SelectItem selectItem2)
                {
                    this.AggresorCalculationType = (TimeAndSalesPanelAggressorCalculationType)selectItem2.Value;
                }

                if (settingsHolder.TryGetValue("ShowTableHeader", out var item5))
                {
                    table.HeaderVisible = (bool)item5.Value;
                    // With a header, columns are resized by selecting the header; without one, by
                    // selecting the column itself.
                    if (table.HeaderVisible)
                    {
                        table.resizeColumnType = TableResizeColumnType.ColumnHeaderSelect;
                    }
                    else
                    {
                        table.resizeColumnType = TableResizeColumnType.ColumnSelect;
                    }
                }

                // This must run before the individual criteria below. The AggregateTrades setter
                // overwrites all four flags, and the following keys then restore each saved flag.
                if (settingsHolder.TryGetValue("AggregateTrades", out var item))
                {
                    AggregateTrades = (bool)item.Value;
                }

                if (settingsHolder.TryGetValue("AggregateTradesByTime", out var item6))
                {
                    AggregateTradesByTime = (bool)item6.Value;
                }
                if (settingsHolder.TryGetValue("AggregateTradesByPrice", out var item7))
                {
                    AggregateTradesByPrice = (bool)item7.Value;
                }
                if (settingsHolder.TryGetValue("AggregateTradesByAggressor", out var item8))
                {
                    AggregateTradesByAggressor = (bool)item8.Value;
                }
                if (settingsHolder.TryGetValue("AggregateTradesByDirection", out var item9))
                {
                    AggregateTradesByDirection = (bool)item9.Value;
                }

                if (settingsHolder.TryGetValue("AggregateTradesDelay", out var item1))
                {
                    AggregateTradesTimeDelay = (int)item1.Value;
                }

                if (settingsHolder.TryGetValue("Range", out var item2))
                {
                    if (item2.Value is DateTimeRange rangeValue)
                    {
                        Range = rangeValue;
                    }
                }

                // Assigning DataMode runs its whole setter: it rebuilds the table and, in history
                // mode, starts a reload.
                if (settingsHolder.TryGetValue(nameof(DataMode), out var item10))
                {
                    DataMode = (TimeSalesPanelDataMode)item10.Value;
                }

                if (settingsHolder.TryGetValue(nameof(CutPriceOptions.CutPrice), out var item11))
                {
                    CutPriceOptions.CutPrice = (bool)item11.Value;
                }

                if (settingsHolder.TryGetValue(nameof(CutPriceOptions.CutDigitsCount), out var item12))
                {
                    CutPriceOptions.CutDigitsCount = (int)item12.Value;
                }

                // Both the key and a list value are required before the formatter settings are
                // replaced.
                if (settingsHolder.TryGetValue("FormattedValueProviderSI", out var item13) && item13?.Value is IList<SettingItem> values)
                {
                    FormattedValueProvider.Settings = values;
                }

                // Marks the table background for redraw, so color and format changes show without
                // waiting for new data.
                table.BGIsDirty();
            }
        }

        /// <summary>
        /// Switching symbol moves the event subscriptions, points the latency observer at the new
        /// symbol, empties the table and, in history mode, loads the new symbol's range. The
        /// condition also passes when the old symbol is null, so any assignment made while no
        /// symbol is set runs the switch.
        /// </summary>
        protected virtual Symbol Symbol
        {
            get => symbol;
            set
            {
                if (symbol == null || symbol != value)
                {
                    // Unsubscribes from the old symbol before the field changes; Subscribe below
                    // reads the field, which by then holds the new value.
                    UnSubscribe(symbol);
                    this.symbol = value;
                    dataLatencyObserver.CurrentSymbol = value;
                    table.ClearAll();
                    this.Subscribe(symbol);
                    // ReloadHistory takes its symbol from CurrentSymbol, which is the selector,
                    // not from this field.
                    if (DataMode == TimeSalesPanelDataMode.History)
                    {
                        ReloadHistory(false);
                    }
                }
            }
        }

        protected override ToolBarRenderer TopToolBar => toolBarRenderer;

        private DateTimeRange Range;

        private CancellationTokenSource loadingCancellationTokenSource;

        private TimeSalesPanelDataMode dataMode;
        /// <summary>
        /// Rebuilds the table for the chosen mode. Real time adds rows at the tail, keeps a row
        /// limit and has no sorting or totals. History adds rows at the head, is sortable, shows
        /// totals, sets the row limit to 0 and then reloads the selected range.
        /// </summary>
        public TimeSalesPanelDataMode DataMode
        {
            get => dataMode;
            set
            {
                dataMode = value;
                // Writes to the combo box only when it disagrees with the new mode, so a change
                // that came from the combo is not written back into it.
                if ((TimeSalesPanelDataMode)this.historyModeController.SelectedItem.Value != value)
                {
                    this.historyModeController.SelectedItem = this.historyModeController.Items.FirstOrDefault(x => (TimeSalesPanelDataMode)x.Value == dataMode);
                }

                if (dataMode == TimeSalesPanelDataMode.RealTime)
                {
                    // Cancels any running history load; that task stops adding rows at its next
                    // cancellation check.
                    AbortLoading();
                    TimeFormat = TIME_FORMAT;
                    table.ClearAll();
                    if (table.RowsLimit == 0) // previously data mode was history
                    {
                        // Restores the limit saved when history mode was entered, or 1000 when
                        // nothing was saved (prevRowsLimit still -1).
                        if (prevRowsLimit != -1)
                        {
                            table.RowsLimit = prevRowsLimit;
                        }
                        else
                        {
                            table.RowsLimit = 1000;
                        }
                    }
                    table.RowAddingBehavior = TableRowAddingBehavior.AddInTail;
                    rangeToolbarItem.Visible = false;
                    table.AllowSorting = false;
                    table.ShowTotal = false;
                }
                else
                {
                    // The history load starts only after the table settings below and the
                    // aggregation reset are applied.
                    TimeFormat = TIME_DATE_FORMAT;
                    // Saves the real-time row limit so that returning to real time can restore it.
                    prevRowsLimit = table.RowsLimit;
                    table.RowsLimit = 0;
                    table.AllowSorting = true;
                    table.RowAddingBehavior = TableRowAddingBehavior.AddInHead;
                    rangeToolbarItem.Visible = true;
                    table.ShowTotal = true;
                }
                // Drops the aggregation state, so the first trade in the new mode never merges
                // into a row from the old mode.
                prevLastBusinessObject = null;
                prevAggregatedRow = null;
                table?.UpdateForceUpdateColumns();
                // -1 hides the progress label and the loading text until a reload sets a
                // percentage again.
                historyLoadingProgress = -1;
                UpdatProgressLabel();
                UpdateTableDataMessage();
                if (dataMode == TimeSalesPanelDataMode.History)
                {
                    ReloadHistory(false);
                }
            }
        }

        /// <summary>
        /// -1 means no row limit has been saved yet.
        /// </summary>
        private int prevRowsLimit = -1;
        /// <summary>
        /// Percentage shown while history loads; -1 means no load is in progress.
        /// </summary>
        private int historyLoadingProgress = -1;

        internal TimeAndSalesPanelAggressorCalculationType AggresorCalculationType { get; set; }

        /// <summary>
        /// Places the rows limit item and any item keyed timeFormat under a View group.
        /// </summary>
        public override void ProcessSettingsVisualGroups(IList<SettingItem> settings)
        {
            base.ProcessSettingsVisualGroups(settings);

            var visualGroup = new SettingItemVisualGroup(loc._("View"), 10);

            settings.ApplyVisualGroup(visualGroup, nameof(table.RowsLimit));
            settings.ApplyVisualGroup(visualGroup, "timeFormat");
        }

        /// <summary>
        /// Fills the symbol selector before the base class populates the panel.
        /// </summary>
        public override void Populate(PluginParameters args = null)
        {
            symbolController.Populate();
            base.Populate(args);
        }

        /// <summary>
        /// Creates the state that later members depend on: FormattedValueProvider and
        /// CutPriceOptions for the Settings getter, and the mode combo and range button for the
        /// DataMode setter. Settings can therefore only be applied after this runs. The panel
        /// starts in real time with 100 rows, aggregation on with a 1 ms delay, and a one-hour
        /// backward history range.
        /// </summary>
        public override void Initialize()
        {
            base.Initialize();
            // Goes through the master setter, so all four aggregation criteria start enabled.
            AggregateTrades = true;
            AggregateTradesTimeDelay = 1;
            FormattedValueProvider = new FormattedValueProvider();
            // Active from the start; its state changes reach the panel's delay indicator through
            // DataLatencyObserver_OnStateChanged.
            dataLatencyObserver = new DataLatencyObserver { IsActive = true };
            dataLatencyObserver.OnStateChanged += DataLatencyObserver_OnStateChanged;

            CutPriceOptions = new TimeAndSalesPanelCutPriceOptions();
            // Redraws every row whenever the price shortening options change.
            CutPriceOptions.ParametersChangd += () => table?.UpdateAllItems(false);

            Range = new DateTimeRange();
            Range.SetRange(Period.HOUR1, DateTimeRangeType.Backward);
            AlertsAllowed = true;
            table.ColumnVisibleChanged += TableOnColumnVisibleChanged;
            table.RowAddingBehavior = TableRowAddingBehavior.AddInTail;
            table.AllowSorting = false;
            table.RowsLimit = 100;
            table.NoDataGlyph = "\uE903";
            table.TableFormatTotal += Table_TableFormatTotal;
            table.ProcessExternalMouseWheel += Table_ProcessExternalMouseWheel;

            // Column 1 gets a custom total labelled as a count.
            table.columns[1].TotalType = AdvancedDataGridViewTextBoxColumnTotalType.Custom;
            table.columns[1].TotalText = "Count: ";

            table.UseSticking = true;

            symbolController = new ToolBarRendererSymbolItem();
            symbolController.Padding = 5;
            symbolController.ValueChanged += SymbolController_ValueChanged;
            symbolController.OnDoDragDrop += SymbolController_OnDoDragDrop;

            var dataModesList = new List<ComboItem>();
            dataModesList.Add(new ComboItem(loc._("Real time"), TimeSalesPanelDataMode.RealTime));
            dataModesList.Add(new ComboItem(loc._("History"), TimeSalesPanelDataMode.History));
            historyModeController = new ToolbarRendererComboBoxItem()
            {
                Width = 110,
                Height = 20,
                Padding = 5,
                TextCorrectionY = -2,
                Items = dataModesList,
                HorizontalAligment = ToolBarRendererBaseItemHorizontalAligment.Left
            };
            // The combo starts on its first entry, Real time. The change handler is attached only
            // after this selection is made.
            historyModeController.SelectedItem = historyModeController.Items[0];
            historyModeController.ValueChanged += HistoryModeController_ValueChanged;

            // The menu toggle flips the master switch, which also sets every criterion to the new
            // value.
            aggregateTradesMI = new NativeMenuItem()
            {
                IsCheckable = true,
                Checked = AggregateTrades,
                Action = i => AggregateTrades = !AggregateTrades
            };
            table.ContextMenuItems.Add(aggregateTradesMI);

            clearTableMI = new NativeMenuItem()
            {
                Action = OnClearTableItemClick,

            };
            table.ContextMenuItems.Add(clearTableMI);
            
            refreshTableMI = new NativeMenuItem()
            {
                Action = OnRefreshTableItemClick
            };
            table.ContextMenuItems.Add(refreshTableMI);
            
            // The submenu is rebuilt from the core's rollover contracts each time it opens. The
            // current contract is listed but disabled; choosing another one rolls this panel from
            // CurrentSymbol to that contract.
            rolloverMI = new NativeMenuItem()
            {
                ItemsInitizalizationFunc = () => Core.Instance.GetSymbolsForRollover(CurrentSymbol)?.Select(contract => new NativeMenuItem()
                {
                    Text = $"{contract.Name} ({contract.ExpirationDate:d})",
                    Enabled=!contract.Equals(CurrentSymbol),
                    Action = _ =>
                    {
                        Rollover(new RolloverParameters() { SymbolsMap = new Dictionary<Symbol, Symbol>() { [CurrentSymbol] = contract } }, CancellationToken.None);
                    },
                }).ToList()
            };
            table.ContextMenuItems.Add(rolloverMI);

            CustomPluginTitle = new SymbolInPluginTitle(this);
            AllowDataExport = true;

            // Sets ShowLevel1 from the initial column visibility before any quote can arrive.
            UpdateQuoteRowsVisibility();

            toolBarRenderer = new ToolBarRenderer(Window);
            toolBarRenderer.Initialize();
            toolBarRenderer.Padding = new NativeThickness(3, 5, 0, 0);
            toolBarRenderer.AddItem(symbolController);
            toolBarRenderer.AddItem(historyModeController);
            // The range button starts hidden; only history mode shows it.
            toolBarRenderer.AddItem(rangeToolbarItem = new ToolBarRendererButtonItem
            {
                Width = 95,
                Height = 20,
                TextCorrectionY = -2,
                Padding = 5,
                ContentType = ToolBarRendererButtonItemContentType.TextOnly,
                FontBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.PrimaryTextColor),
                Visible = false
            });
            rangeToolbarItem.OnMouseClick += RangeToolbarItem_ValueChanged;
            // Right-aligned label for loading progress; UpdatProgressLabel shows it only while a
            // load runs.
            toolBarRenderer.AddItem(historyLoadingToolbarItem = new ToolBarRendererLabelItem
            {
                HorizontalAligment = ToolBarRendererBaseItemHorizontalAligment.Right,
                Padding = 5,
                Height = 18,
                Text = ""
            });

            // Needs rangeToolbarItem, which is created just above.
            UpdateRangeButtonText();
        }

        protected override void OnLayoutUpdated()
        {
            base.OnLayoutUpdated();
            if (table != null)
            {
                // Leaves room above the table for the 30-pixel toolbar when the toolbar is shown.
                table.Layout.Margin = NonClientMargin.AddTop(ShowToolBar ? 30 : 0);
            }

            if (toolBarRenderer != null)
            {
                toolBarRenderer.Layout.Margin = NonClientMargin;
                toolBarRenderer.Layout.VerticalAlignment = NativeVerticalAlignment.Stretch;
                toolBarRenderer.Layout.Height = 30;
            }
        }

        /// <summary>
        /// Any change in column visibility recomputes ShowLevel1, which decides whether quotes
        /// become rows.
        /// </summary>
        private void TableOnColumnVisibleChanged(Table table, int index)
        {
            UpdateQuoteRowsVisibility();
        }

        /// <summary>
        /// True when any quote column is visible. Only then do live quotes become rows and history
        /// loads request quotes.
        /// </summary>
        private bool ShowLevel1 { get; set; }

        /// <summary>
        /// Cancels history loading and detaches the trade and quote handlers before the base class
        /// tears the panel down.
        /// </summary>
        public override void Dispose()
        {
            AbortLoading();
            UnSubscribe(Symbol);

            dataLatencyObserver.OnStateChanged -= DataLatencyObserver_OnStateChanged;
            dataLatencyObserver.Dispose();
            toolBarRenderer?.Dispose();
            
            base.Dispose();
        }

        /// <summary>
        /// Each control or menu item is renamed only if it exists.
        /// </summary>
        public override void Localize()
        {
            base.Localize();
            dataLatencyObserver.Localize();
            UpdateTableDataMessage();
            if (symbolController != null)
            {
                symbolController.Text = loc._("Symbol");
            }
            if (aggregateTradesMI != null)
            {
                aggregateTradesMI.Text = loc._("Aggregate trades");
            }

            if (clearTableMI != null)
            {
                clearTableMI.Text = loc._("Clear table");
            }

            if (refreshTableMI != null)
            {
                refreshTableMI.Text = loc._("Refresh");
            }

            if (rolloverMI != null)
            {
                rolloverMI.Text = loc._("Rollover");
            }
        }

        /// <summary>
        /// Reads and writes through the symbol selector. Setting a non-null symbol also caches its
        /// quote delta calculation type for the default coloring scheme; a null value leaves the
        /// cached type unchanged.
        /// </summary>
        public override Symbol CurrentSymbol
        {
            get => symbolController?.CurrentSymbol;
            set
            {
                symbolController.CurrentSymbol = value;
                if (value != null)
                {
                    DeltaCalculationType = value.GetDeltaCalculationTypeForQuotes();
                }
            }
        }

        protected DeltaCalculationType DeltaCalculationType { get; private set; }

        /// <summary>
        /// AbbreviateVolumes is static, so this setting applies to every TimeAndSalesTableItem in
        /// the process, not only this panel's rows.
        /// </summary>
        public override void UpdateSettings()
        {
            base.UpdateSettings();
            dataLatencyObserver.DataLatencyLimitMs = (int)Application.Instance.Settings.GetSettingValue("DataLatencyLimitMs");
            TimeAndSalesTableItem.AbbreviateVolumes = (bool)Application.Instance.Settings.GetSettingValue("AbbreviateVolumes");
            table.UpdateAllItems(true);

            UpdateRangeButtonText();
        }

        /// <summary>
        /// Export is refused with an error notice unless the rules manager returns OK for the
        /// current symbol.
        /// </summary>
        protected override void ExportData()
        {
            if (Core.Instance.RulesManager.IsAllowed("Allow export", CurrentSymbol).Status != TradingOperationStatus.OK)
            {
                Application.Instance.Notifications.ShowError("Data from current connection can not be exported");
                return;
            }

            base.ExportData();
        }

        /// <summary>
        /// A change in the selector drives the Symbol setter, which resubscribes and clears or
        /// reloads the table, and then refreshes the title and the empty-table text.
        /// </summary>
        private protected virtual void SymbolController_ValueChanged()
        {
            Symbol = symbolController.CurrentSymbol;
            UpdateTitle();
            UpdateTableDataMessage();
        }

        private void HistoryModeController_ValueChanged()
        {
            DataMode = (TimeSalesPanelDataMode)this.historyModeController.SelectedItem.Value;
        }

        private void RangeToolbarItem_ValueChanged(ToolBarRendererBaseItem item)
        {
            try
            {
                // Screen position of the range button's top-left corner; the picker is opened next
                // to it with a small offset.
                var point = ((ToolBarRendererBaseItem)this.rangeToolbarItem).parentToolbar.PointToScreen(((ToolBarRendererBaseItem)this.rangeToolbarItem).ClientRectangle.X, ((ToolBarRendererBaseItem)this.rangeToolbarItem).ClientRectangle.Y);

                Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
                {
                    Name = "DateRangePickerPlugin",
                    Parameters = new PluginParameters()
                                .Add("POSITION", new Point { X = point.X - 8, Y = point.Y + 9 })
                                .Add("PARAMETER", new DatePickerParams()
                                {
                                    Callback = (arg) =>
                                    {
                                        try
                                        {
                                            // The picker's result replaces the range; the table
                                            // then reloads and the button text follows. Exceptions
                                            // thrown here are discarded.
                                            Range = arg.RangeSelector;
                                            ReloadHistory(false);
                                            UpdateRangeButtonText();
                                        }
                                        catch { }
                                    },
                                    Format = DatePickerPluginFormat.dateTimePickers,
                                    RangeSelector = Range,
                                    Ranges = new Dictionary<string, DateTimeRange>
                                    {
                                        { "Last 1 Hour", new DateTimeRange(Period.HOUR1, DateTimeRangeType.Backward) },
                                        { "Last 3 Hours", new DateTimeRange(Period.HOUR3, DateTimeRangeType.Backward) },
                                        { "Last 6 Hours", new DateTimeRange(Period.HOUR6, DateTimeRangeType.Backward) },
                                        { "Last 12 Hours", new DateTimeRange(Period.HOUR12, DateTimeRangeType.Backward) },
                                        { "Last day", new DateTimeRange(Period.DAY1, DateTimeRangeType.Backward) },
                                        { "Last week", new DateTimeRange(Period.WEEK1, DateTimeRangeType.Backward) },
                                        { "Last month", new DateTimeRange(Period.MONTH1, DateTimeRangeType.Backward) }
                                    }
                                })
                });
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }

        /// <summary>
        /// In real time, adds a quote row only while a quote column is visible, and colors its bid
        /// and ask cells against the previous quote. The previous bid and ask are updated for every
        /// quote, so trade coloring keeps the current spread even while quote rows are hidden.
        /// History mode ignores live quotes.
        /// </summary>
        private void TimeAndSalesPanel_NewQuote(Symbol symbol, Quote quote)
        {
            try
            {
                if (dataMode == TimeSalesPanelDataMode.History)
                {
                    return;
                }

                var businessObject = new TimeAndSalesBusinessObject(quote, this.Symbol);

                if (ShowLevel1)
                {
                    TableRow item = AddItemToTable(businessObject);
                    if (item != null)
                    {
                        ColorQuoteRow(this, item, quote.Bid, quote.Ask, previousBid, previousAsk);
                    }
                }

                previousAsk = quote.Ask;
                previousBid = quote.Bid;
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }

        /// <summary>
        /// Colors the bid cell and the ask cell independently, by the sign of each one's change; a
        /// side that did not change keeps its color. Example: a previous bid of 100.00 and a new
        /// bid of 100.25 give Up on the bid cell, while an ask unchanged at 100.50 is left alone.
        /// On the first quote both previous values are 0, so any positive price colors Up.
        /// </summary>
        private static void ColorQuoteRow(TimeAndSales panel, TableRow item, double bid, double ask, double previousBid, double previousAsk)
        {
            var askSpread = ask - previousAsk;
            var bidSpread = bid - previousBid;

            if (bidSpread > 0)
            {
                UpdateBidRowColor(item, QuoteItemColoringType.Up, panel);
            }
            else if (bidSpread < 0)
            {
                UpdateBidRowColor(item, QuoteItemColoringType.Down, panel);
            }

            if (askSpread > 0)
            {
                UpdateAskRowColor(item, QuoteItemColoringType.Up, panel);
                return;
            }
            else if (askSpread < 0)
            {
                UpdateAskRowColor(item, QuoteItemColoringType.Down, panel);
            }
        }

        /// <summary>
        /// In real time, each trade either becomes a new colored row or, with aggregation on and
        /// NeedAggregate true, adds its size to the previous trade. In the second case the existing
        /// row is refilled and redrawn, with no new row and no recoloring.
        /// </summary>
        private void TimeAndSalesPanel_NewLast(Symbol symbol, Last last)
        {
            try
            {
                if (dataMode == TimeSalesPanelDataMode.History)
                {
                    return;
                }

                var businessObject = new TimeAndSalesBusinessObject(last, Symbol);

                if (AggregateTrades)
                {
                    if (NeedAggregate(prevLastBusinessObject, businessObject))
                    {
                        // The summed size is kept on the previous business object. The row is then
                        // refilled from its own item.
                        this.prevLastBusinessObject.Size = this.prevLastBusinessObject.Size + last.Size;
                        if (this.prevAggregatedRow != null)
                        {
                            this.prevAggregatedRow.FillRowByItem(this.prevAggregatedRow.item);
                            this.table.BGIsDirty();
                            return;
                        }
                        else
                        {
                            // The merged object has no row (AddItemToTable returned null for
                            // it), so it is added as a fresh row.
                            businessObject = prevLastBusinessObject;
                        }
                    }

                    TableRow item = AddItemToTable(businessObject);
                    if (item != null)
                    {
                        // Calling .Value on the price, aggressor flag or tick direction throws if
                        // that field is null. The catch below then logs the error, and the row
                        // stays uncolored.
                        ColorTradeRow(this, item, businessObject.Last.Value, businessObject.AggressorFlag.Value, businessObject.TickDirection.Value, previousBid, previousAsk);
                    }

                    // Remembers this trade and its row for the next NeedAggregate check; the row
                    // is null if none was added.
                    prevLastBusinessObject = businessObject;
                    prevAggregatedRow = item;
                }
                else
                {
                    // Without aggregation the raw trade fields color the row, and no aggregation
                    // state is kept.
                    TableRow item = AddItemToTable(businessObject);
                    if (item != null)
                    {
                        ColorTradeRow(this, item, last.Price, last.AggressorFlag, last.TickDirection, previousBid, previousAsk);
                    }
                }
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }

        /// <summary>
        /// Picks a classification for the trade and sets the row's text color once; a row that
        /// already has a color is left alone. The scheme decides whether tick direction or
        /// aggressor flag is the input, and the default scheme follows the symbol's delta type. The
        /// calculation type decides whether that input is used directly or weighed against the
        /// previous quote.
        /// </summary>
        private static void ColorTradeRow(TimeAndSales panel, TableRow item, double lastPrice, AggressorFlag lastAggresorFlag, TickDirection lastTickDirection, double previousBid, double previousAsk)
        {
            if (!item.ForeColor.IsEmpty)
            {
                return;
            }

            TradeItemColoringType tradeItemColoringType;
            if (panel.coloringScheme == default(ColoringScheme))
            {
                if (panel.DeltaCalculationType == DeltaCalculationType.TickDirection)
                {
                    if (panel.AggresorCalculationType == TimeAndSalesPanelAggressorCalculationType.CalculateByPanel)
                    {
                        tradeItemColoringType = GetTradeItemColoringType(previousAsk, previousBid, lastPrice, lastTickDirection);
                    }
                    else
                    {
                        tradeItemColoringType = GetTradeItemColoringType(lastTickDirection);
                    }
                }
                else
                {
                    if (panel.AggresorCalculationType == TimeAndSalesPanelAggressorCalculationType.CalculateByPanel)
                    {
                        tradeItemColoringType = GetTradeItemColoringType(previousAsk, previousBid, lastPrice, lastAggresorFlag);
                    }
                    else
                    {
                        tradeItemColoringType = GetTradeItemColoringType(lastAggresorFlag);
                    }
                }
            }
            else if (panel.coloringScheme == ColoringScheme.ByTickDirection)
            {
                if (panel.AggresorCalculationType == TimeAndSalesPanelAggressorCalculationType.CalculateByPanel)
                {
                    tradeItemColoringType = GetTradeItemColoringType(previousAsk, previousBid, lastPrice, lastTickDirection);
                }
                else
                {
                    tradeItemColoringType = GetTradeItemColoringType(lastTickDirection);
                }
            }
            else
            {
                if (panel.AggresorCalculationType == TimeAndSalesPanelAggressorCalculationType.CalculateByPanel)
                {
                    tradeItemColoringType = GetTradeItemColoringType(previousAsk, previousBid, lastPrice, lastAggresorFlag);
                }
                else
                {
                    tradeItemColoringType = GetTradeItemColoringType(lastAggresorFlag);
                }
            }
            item.ForeColor = GetTradeRowColor(tradeItemColoringType, panel);
        }

        /// <summary>
        /// Each row gets the current time format, cut-price options and formatter. The result is
        /// null when there is no table or when the table adds no row.
        /// </summary>
        protected TableRow AddItemToTable(TimeAndSalesBusinessObject businessObject)
        {
            return this.table?.AddItem(new TimeAndSalesTableItem(businessObject, this.TimeFormat, this.CutPriceOptions, this.FormattedValueProvider));
        }

        private void Subscribe(Symbol instr)
        {
            if (instr == null)
            {
                return;
            }
            instr.NewLast += TimeAndSalesPanel_NewLast;
            instr.NewQuote += TimeAndSalesPanel_NewQuote;
        }

        private void UnSubscribe(Symbol instr)
        {
            if (instr == null)
            {
                return;
            }
            instr.NewLast -= TimeAndSalesPanel_NewLast;
            instr.NewQuote -= TimeAndSalesPanel_NewQuote;
        }

        /// <summary>
        /// Maps a classification to the panel's current color; a value without a case throws
        /// ArgumentOutOfRangeException.
        /// </summary>
        protected static Color GetTradeRowColor(TradeItemColoringType coloringType, TimeAndSales panel)
        {
            switch (coloringType)
            {
                case TradeItemColoringType.AboveAsk:
                    return panel.aboveAskForegroundColor;
                case TradeItemColoringType.AtAsk:
                    return panel.atAskForegroundColor;
                case TradeItemColoringType.AtBid:
                    return panel.atBidForegroundColor;
                case TradeItemColoringType.BelowBid:
                    return panel.belowBidForegroundColor;
                case TradeItemColoringType.BetweenSpread:
                    return panel.betweenSpreadForegroundColor;
                case TradeItemColoringType.Quotes:
                    return panel.quotesForegroundColor;
                default:
                    throw new ArgumentOutOfRangeException("coloringType", coloringType, null);
            }
        }

        /// <summary>
        /// Maps an up or down quote move to the tick colors; any other value throws
        /// ArgumentOutOfRangeException.
        /// </summary>
        protected static Color GetQuoteRowColor(QuoteItemColoringType coloringType, TimeAndSales panel)
        {
            switch (coloringType)
            {
                case QuoteItemColoringType.Up:
                    return panel.upTickForegroundColor;
                case QuoteItemColoringType.Down:
                    return panel.downTickForegroundColor;
                default:
                    throw new ArgumentOutOfRangeException("coloringType", coloringType, null);
            }
        }

        /// <summary>
        /// Converts the tick direction into an aggressor flag with Symbol.ConvertTickDirection,
        /// then classifies it against the quote exactly like a provider flag.
        /// </summary>
        protected static TradeItemColoringType GetTradeItemColoringType(double lastAsk, double lastBid, double tradePrice, TickDirection tickDirection)
        {
            var aggressor = Symbol.ConvertTickDirection(tickDirection);
            return GetTradeItemColoringType(lastAsk, lastBid, tradePrice, aggressor);
        }
        /// <summary>
        /// Provider flag used directly: buy maps to BelowBid, sell to AboveAsk, anything else to
        /// BetweenSpread. Only those three colors appear in this mode.
        /// </summary>
        private static TradeItemColoringType GetTradeItemColoringType(AggressorFlag aggressor)
        {
            switch (aggressor)
            {
                case AggressorFlag.Buy:
                    return TradeItemColoringType.BelowBid;
                case AggressorFlag.Sell:
                    return TradeItemColoringType.AboveAsk;
                default:
                    return TradeItemColoringType.BetweenSpread;
            }

        }

        /// <summary>
        /// Same mapping for tick direction: a down tick maps to BelowBid, an up tick to AboveAsk,
        /// and any other direction to BetweenSpread.
        /// </summary>
        private static TradeItemColoringType GetTradeItemColoringType(TickDirection tickDirection)
        {
            switch (tickDirection)
            {
                case TickDirection.DownTick:
                    return TradeItemColoringType.BelowBid;
                case TickDirection.UpTick:
                    return TradeItemColoringType.AboveAsk;
                default:
                    return TradeItemColoringType.BetweenSpread;
            }
        }

        /// <summary>
        /// Classifies a trade by its price against the previous bid and ask, and the aggressor flag
        /// chooses between the paired classes at each price level. A bid of 0, or a bid at or above
        /// the ask, skips the price comparison and uses the flag alone: buy gives AtAsk, sell gives
        /// AtBid.
        /// </summary>
        private static TradeItemColoringType GetTradeItemColoringType(double lastAsk, double lastBid, double tradePrice, AggressorFlag aggressor)
        {
            if (lastBid == 0 || lastBid >= lastAsk)
            {
                switch (aggressor)
                {
                    case AggressorFlag.Buy:
                        return TradeItemColoringType.AtAsk;
                    case AggressorFlag.Sell:
                        return TradeItemColoringType.AtBid;
                    default:
                        return TradeItemColoringType.BetweenSpread;
                }
            }
            // Example with bid 100 and ask 100.5: a trade at 99.75 is BelowBid with a Buy or
            // Undefined flag and AtAsk with Sell. A trade at 101 is AboveAsk with Sell or
            // Undefined and AtBid with Buy.
            if (tradePrice < lastBid)
            {
                if (aggressor == AggressorFlag.Buy || aggressor == AggressorFlag.Undefined)
                {
                    return TradeItemColoringType.BelowBid;
                }
                return TradeItemColoringType.AtAsk;
            }
            if (tradePrice == lastBid)
            {
                if (aggressor == AggressorFlag.Buy || aggressor == AggressorFlag.Undefined)
                {
                    return TradeItemColoringType.AtBid;
                }
                return TradeItemColoringType.AtAsk;
            }
            if (tradePrice > lastAsk)
            {
                if (aggressor == AggressorFlag.Sell || aggressor == AggressorFlag.Undefined)
                {
                    return TradeItemColoringType.AboveAsk;
                }
                return TradeItemColoringType.AtBid;
            }
            if (tradePrice == lastAsk)
            {
                if (aggressor == AggressorFlag.Sell || aggressor == AggressorFlag.Undefined)
                {
                    return TradeItemColoringType.AtAsk;
                }
                return TradeItemColoringType.AtBid;
            }
            // Strictly inside the spread only the flag counts: sell gives AtAsk, buy gives AtBid,
            // anything else gives BetweenSpread.
            switch (aggressor)
            {
                case AggressorFlag.Sell:
                    return TradeItemColoringType.AtAsk;
                case AggressorFlag.Buy:
                    return TradeItemColoringType.AtBid;
                default:
                    return TradeItemColoringType.BetweenSpread;
            }
        }
        /// <summary>
        /// Classifies a business object without looking at prices. When the delta type is
        /// TickDirection, the converted tick direction replaces the flag, and a missing direction
        /// is read as its default value. Buy then maps to AtBid, sell to AtAsk, and anything else,
        /// including a null object or flag, to BetweenSpread.
        /// </summary>
        protected static TradeItemColoringType GetTradeItemColoringType(TimeAndSalesBusinessObject timeSalesBusinesObject, DeltaCalculationType deltaCalculationType)
        {
            if (timeSalesBusinesObject == null)
            {
                return TradeItemColoringType.BetweenSpread;
            }
            AggressorFlag? aggressorFlag = timeSalesBusinesObject.AggressorFlag;
            if (deltaCalculationType == DeltaCalculationType.TickDirection)
            {
                aggressorFlag = Symbol.ConvertTickDirection(timeSalesBusinesObject.TickDirection.GetValueOrDefault());
            }
            if (aggressorFlag.HasValue)
            {
                switch (aggressorFlag.GetValueOrDefault())
                {
                    case AggressorFlag.Buy:
                        return TradeItemColoringType.AtBid;
                    case AggressorFlag.Sell:
                        return TradeItemColoringType.AtAsk;
                }
            }
            return TradeItemColoringType.BetweenSpread;
        }

        /// <summary>
        /// Recolors only the bid price cell, not the whole row.
        /// </summary>
        private static void UpdateBidRowColor(TableRow row, QuoteItemColoringType coloringType, TimeAndSales panel)
        {
            row.cells[BID_COLUMN_INDEX].ForeColor = GetQuoteRowColor(coloringType, panel);
        }

        /// <summary>
        /// Recolors only the ask price cell, not the whole row.
        /// </summary>
        private static void UpdateAskRowColor(TableRow row, QuoteItemColoringType coloringType, TimeAndSales panel)
        {
            row.cells[ASK_COLUMN_INDEX].ForeColor = GetQuoteRowColor(coloringType, panel);
        }

        /// <summary>
        /// True if any of the six bid or ask price, size or tick-direction columns is shown.
        /// </summary>
        private bool IsAnyQuoteColumnVisible()
        {
            return table.columns[BID_COLUMN_INDEX].Visible
                || table.columns[ASK_COLUMN_INDEX].Visible
                || table.columns[BID_SIZE_COLUMN_INDEX].Visible
                || table.columns[ASK_SIZE_COLUMN_INDEX].Visible
                || table.columns[BID_TICK_DIRECTION_COLUMN_INDEX].Visible
                || table.columns[ASK_TICK_DIRECTION_COLUMN_INDEX].Visible;
        }

        private void UpdateQuoteRowsVisibility()
        {
            ShowLevel1 = IsAnyQuoteColumnVisible();
        }

        /// <summary>
        /// Totals for column 3 and for the bid and ask size columns are formatted as quantities, in
        /// lots when the platform wants lots for this symbol type. Other columns get null.
        /// </summary>
        private string Table_TableFormatTotal(double value, int column, TableGroupRow groupRow)
        {
            switch (column)
            {
                case 3:
                case BID_SIZE_COLUMN_INDEX:
                case ASK_SIZE_COLUMN_INDEX:
                    return FormattedValueProvider.FormatQuantity(value, CurrentSymbol, Application.Instance.NeedDisplayQuantityInLots(CurrentSymbol.SymbolType));
            }
            return null;
        }

        /// <summary>
        /// Allows a merge only when the previous trade has a time, a price and an aggressor flag
        /// and a current trade exists; each enabled criterion can then refuse. With no criterion
        /// enabled, every such pair merges. Example with a 1 ms delay: trades 0.5 ms apart may
        /// merge, trades 2 ms apart never do.
        /// </summary>
        protected bool NeedAggregate(TimeAndSalesBusinessObject prevObject, TimeAndSalesBusinessObject currentObject)
        {
            if (prevObject?.Time != null && prevObject.Last != null && prevObject.AggressorFlag != null &&
                currentObject != null)
            {
                // A negative gap, where the new trade is timed before the previous one, never
                // exceeds the delay, so it passes this check.
                if (AggregateTradesByTime && (currentObject.Time.Value.Subtract(prevObject.Time.Value).TotalMilliseconds > this.AggregateTradesTimeDelay))
                {
                    return false;
                }

                // Compares the nullable prices exactly; a current trade without a price differs
                // from any previous price.
                if (AggregateTradesByPrice && prevObject.Last != currentObject.Last)
                {
                    return false;
                }

                if (AggregateTradesByAggressor && prevObject.AggressorFlag != currentObject.AggressorFlag)
                {
                    return false;
                }

                // Tick directions compare as nullable values, so two missing directions count as
                // equal.
                if (AggregateTradesByDirection && prevObject.TickDirection != currentObject.TickDirection)
                {
                    return false;
                }

                return true;
            }

            return false;
        }
        
        /// <summary>
        /// Ctrl plus wheel changes the hidden digit count by one for each 120-unit notch. Integer
        /// division drops partial notches, so a Delta of 60 changes nothing. A count of 0 or below
        /// is clamped to 0 and turns short price format off; any positive count turns it on.
        /// </summary>
        private bool Table_ProcessExternalMouseWheel(NativeMouseEventArgs e, IModifierKeys keys)
        {
            if (keys.ModifierKeys == NativeModifierKeys.Ctrl)
            {
                int delta = e.Delta / 120;
                CutPriceOptions.CutDigitsCount += delta;
                if (CutPriceOptions.CutDigitsCount <= 0)
                {
                    CutPriceOptions.CutPrice = false;
                    CutPriceOptions.CutDigitsCount = 0;
                }
                else
                {
                    CutPriceOptions.CutPrice = true;
                }

                // Shows Disabled for a count of 0 and the number otherwise, in a short-lived info
                // label.
                table.InfoLabel = loc._("Hide digits:") + " " + (CutPriceOptions.CutDigitsCount == 0 ? loc._("Disabled") : (object)CutPriceOptions.CutDigitsCount);
                table.InfoLabelTickCounter = 4;
                return true;
            }

            return false;
        }

        /// <summary>
        /// Clearing also drops the aggregation state, so the next trade starts a fresh row instead
        /// of adding to a row that was removed.
        /// </summary>
        private void OnClearTableItemClick(NativeMenuItem item)
        {
            this.table?.ClearAll();
            prevLastBusinessObject = null;
            prevAggregatedRow = null;
        }

        private void OnRefreshTableItemClick(NativeMenuItem item)
        {
            ReloadHistory(true);
        }
        /// <summary>
        /// Updates the menu items just before the menu opens: Clear is enabled only when there are
        /// rows, Refresh is shown only in history mode, and Rollover only when the symbol allows
        /// it.
        /// </summary>
        protected override void ShowContextMenu(NativeContextMenu contextMenu)
        {
            this.clearTableMI.Enabled = table.RowsArray.Count > 0;
            this.refreshTableMI.Visible = DataMode == TimeSalesPanelDataMode.History;
            this.aggregateTradesMI.Checked = AggregateTrades;
            this.rolloverMI.Visible = CurrentSymbol?.IsAllowedForRollover() ?? false;
            base.ShowContextMenu(contextMenu);
        }

        public override void OnThemeChanged()
        {
            base.OnThemeChanged();


            // Theme colors replace the fallbacks. Above ask and below bid reuse the sell and buy
            // colors at alpha 200, so they differ from the at-ask and at-bid colors.
            aboveAskForegroundColor = Color.FromArgb(200, Application.Instance.Themes.SelectedTheme.SellColor);
            atAskForegroundColor = Application.Instance.Themes.SelectedTheme.SellColor;
            atBidForegroundColor = Application.Instance.Themes.SelectedTheme.BuyColor;
            belowBidForegroundColor = Color.FromArgb(200, Application.Instance.Themes.SelectedTheme.BuyColor);
            betweenSpreadForegroundColor = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
            quotesForegroundColor = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
            downTickForegroundColor = Application.Instance.Themes.SelectedTheme.SellColor;
            upTickForegroundColor = Application.Instance.Themes.SelectedTheme.BuyColor;
        }

        /// <summary>
        /// Sets the empty-table text by priority: no symbol first, then loading progress while
        /// history loads with no rows, then a no-data note. When rows are present the message stays
        /// empty.
        /// </summary>
        private void UpdateTableDataMessage()
        {
            if (table == null)
            {
                return;
            }

            table.NoDataMessage = string.Empty;
            if (CurrentSymbol == null)
            {
                table.NoDataMessage = loc._("No symbol selected");
                return;
            }

            if (table.RealRowsCount == 0)
            {
                if (historyLoadingProgress >= 0)
                {
                    table.NoDataMessage = string.Format("{0}... ({1}%)", loc._("Loading history"), historyLoadingProgress);
                }
                else
                {
                    table.NoDataMessage = string.Format("{0} {1}", loc._("No data for"), CurrentSymbol.Name);
                }
            }
        }

        /// <summary>
        /// Cancels any running load, empties the table and the aggregation state, then starts
        /// ReloadHistoryAsync on a task with a fresh token and the current symbol and range.
        /// forceReload is passed to the history request; the Refresh menu item sets it.
        /// </summary>
        private void ReloadHistory(bool forceReload)
        {
            AbortLoading();

            this.table.ClearAll();
            prevLastBusinessObject = null;
            prevAggregatedRow = null;

            if (this.PluginState < PluginState.InitializingFocusedContent) //states greater than InitializingFocusedContent mean that plugin is already attached to window
            {
                return;
            }

            // Each load owns its own token source. AbortLoading cancels it, while an earlier task
            // keeps checking its own, already cancelled, token.
            loadingCancellationTokenSource = new CancellationTokenSource();
            var requestParameters = new HistoryRequestParameters()
            {
                Symbol = CurrentSymbol,
                CancellationToken = this.loadingCancellationTokenSource.Token,
                FromTime = Range.From,
                ToTime = Range.To,
                ForceReload = forceReload
            };
            // The parameters object reaches the task as its state argument.
            Task.Factory.StartNew(ReloadHistoryAsync, requestParameters);
        }

        /// <summary>
        /// Splits the range into the symbol's history download steps. For each step it fetches
        /// trades and, if quote columns were visible when the load started, quotes; it then merges
        /// them by time and adds rows with the same aggregation and coloring as live data. Local
        /// prevBid and prevAsk follow the loaded quotes, so trades are colored against history
        /// rather than the live quote.
        /// </summary>
        private void ReloadHistoryAsync(object obj)
        {
            try
            {
                HistoryRequestParameters requestParameters = (HistoryRequestParameters)obj;
                var symbol = requestParameters.Symbol;
                if (symbol == null || symbol.State == BusinessObjectState.Fake)
                {
                    return;
                }

                // ShowLevel1 is read once, so toggling quote columns during the load does not
                // change what this load fetches.
                bool showLevel1 = ShowLevel1;
                double prevAsk = 0;
                double prevBid = 0;

                var downloadingStepSplittedRanges = new Interval<DateTime>(requestParameters.FromTime, requestParameters.ToTime).Split(symbol.GetHistoryDownloadingStep()).ToArray();
                historyLoadingProgress = 0;
                UpdatProgressLabel();
                UpdateTableDataMessage();
                for (int splittedRangeIndex = 0; splittedRangeIndex < downloadingStepSplittedRanges.Length; splittedRangeIndex++)
                {
                    var timeInterval = downloadingStepSplittedRanges[splittedRangeIndex];
                    if (requestParameters.CancellationToken.IsCancellationRequested)
                    {
                        return;
                    }

                    List<TimeAndSalesBusinessObject> businessObjects = new();

                    // Trades are requested only if the symbol's metadata lists Last among its tick
                    // aggregation types; if the metadata is absent, they are not requested.
                    if (symbol.HistoryMetadata?.AllowedHistoryTypesHistoryAggregationTick?.Contains(HistoryType.Last) ?? false)
                    {
                        var historyRequestParameters = new HistoryRequestParameters(requestParameters)
                        {
                            Aggregation = new HistoryAggregationTick(HistoryType.Last),
                            FromTime = timeInterval.From,
                            ToTime = timeInterval.To,
                        };

                        var data = symbol.GetHistory(historyRequestParameters);

                        for (int index = 0; index < data.Count; index++)
                        {
                            // The cast relies on the request having asked for Last ticks; quote
                            // data below is cast to HistoryItemTick instead.
                            HistoryItemLast historyItem = (HistoryItemLast)data[index];

                            businessObjects.Add(new TimeAndSalesBusinessObject(historyItem, symbol));
                        }
                    }
                    // Quotes are requested only when quote columns were visible and the metadata
                    // lists Quote among the tick aggregation types.
                    if (showLevel1 && (symbol.HistoryMetadata?.AllowedHistoryTypesHistoryAggregationTick?.Contains(HistoryType.Quote) ?? false))
                    {
                        var historyRequestParameters = new HistoryRequestParameters(requestParameters)
                        {
                            Aggregation = new HistoryAggregationTick(HistoryType.Quote),
                            FromTime = timeInterval.From,
                            ToTime = timeInterval.To,
                        };

                        var data = symbol.GetHistory(historyRequestParameters);

                        for (int index = 0; index < data.Count; index++)
                        {
                            HistoryItemTick historyItem = (HistoryItemTick)data[index];

                            businessObjects.Add(new TimeAndSalesBusinessObject(historyItem, symbol));
                        }
                    }

                    // A second cancellation check after the requests, so a cancelled load adds
                    // nothing from this step.
                    if (requestParameters.CancellationToken.IsCancellationRequested)
                    {
                        return;
                    }

                    // OrderBy is stable, so at equal times the trades, which were added first,
                    // stay ahead of the quotes.
                    businessObjects = businessObjects.OrderBy(it => it.Time).ToList();

                    // Drawing is suspended while a step's rows are added and resumed afterwards.
                    table.SuspendDrawing = true;
                    for (int index = 0; index < businessObjects.Count; index++)
                    {
                        // Checks for cancellation every 100 items. A break skips the rest of this
                        // step but still resumes drawing, and the check at the start of the next
                        // step ends the load.
                        if (index % 100 == 0)
                        {
                            if (requestParameters.CancellationToken.IsCancellationRequested)
                            {
                                break;
                            }
                        }

                        var businessObject = businessObjects[index];

                        // Only trades can merge; quote objects have no Last value and always get
                        // their own row.
                        if (AggregateTrades && businessObject.Last != null && NeedAggregate(prevLastBusinessObject, businessObject))
                        {
                            this.prevLastBusinessObject.Size = this.prevLastBusinessObject.Size + businessObject.Size;
                            if (this.prevAggregatedRow != null)
                            {
                                this.prevAggregatedRow.FillRowByItem(this.prevAggregatedRow.item);
                                continue;
                            }
                            else
                            {
                                // As in the live path, a merged object that has no row of its own
                                // is added as a new row.
                                businessObject = prevLastBusinessObject;
                            }
                        }

                        var row = AddItemToTable(businessObject);

                        if (row != null)
                        {
                            // Checks the item taken from the list, which is a trade whenever it
                            // was replaced by prevLastBusinessObject, so merged trades take this
                            // branch.
                            if (businessObjects[index].Last != null)
                            {
                                // Trades are colored against the last loaded quote. Before any
                                // quote has loaded both values are 0, which sends the classifier
                                // to its flag-only branch.
                                ColorTradeRow(this, row, businessObject.Last.Value, businessObject.AggressorFlag.Value, businessObject.TickDirection.Value, prevBid, prevAsk);
                                this.prevLastBusinessObject = businessObject;
                                this.prevAggregatedRow = row;
                            }
                            else
                            {
                                // Quotes move the local previous bid and ask forward after being
                                // colored, so the next trade or quote compares against this one.
                                ColorQuoteRow(this, row, businessObject.Bid.Value, businessObject.Ask.Value, prevBid, prevAsk);
                                prevBid = businessObjects[index].Bid.Value;
                                prevAsk = businessObjects[index].Ask.Value;
                            }
                        }
                    }
                    table.SuspendDrawing = false;

                    // Progress uses the index of the step just finished: with 4 steps it reads 0,
                    // 25, 50 and 75 percent. It never shows 100, because the finally block then
                    // sets it to -1.
                    historyLoadingProgress = 100 * splittedRangeIndex / downloadingStepSplittedRanges.Length;
                    UpdatProgressLabel();
                    UpdateTableDataMessage();
                }
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
            finally
            {
                // Runs after success, cancellation or error, so the label is hidden and the
                // empty-table text restored in every case.
                historyLoadingProgress = -1;
                UpdatProgressLabel();
                UpdateTableDataMessage();
            }
        }

        /// <summary>
        /// Cancels the current load's token and forgets the source; the task stops at its next
        /// cancellation check. Progress is reset to -1, but the label is not redrawn here.
        /// </summary>
        private void AbortLoading()
        {
            loadingCancellationTokenSource?.Cancel();
            loadingCancellationTokenSource = null;
            historyLoadingProgress = -1;
        }

        /// <summary>
        /// Shows the label only while progress is 0 or more; any exception while updating it is
        /// ignored.
        /// </summary>
        private void UpdatProgressLabel()
        {
            try
            {
                historyLoadingToolbarItem.Visible = historyLoadingProgress >= 0;
                historyLoadingToolbarItem.Text = string.Format("{0}... ({1}%)", loc._("Loading history"), historyLoadingProgress);
                historyLoadingToolbarItem.parentToolbar.BGisDirty();
            }
            catch { }
        }

        /// <summary>
        /// The button text is the range's start and end in the user's selected time zone, joined by
        /// a dash.
        /// </summary>
        private void UpdateRangeButtonText()
        {
            try
            {
                rangeToolbarItem.Text = Core.Instance.TimeUtils.GetFormatedDateShortTime(Range.From.ToSelectedTimeZone()) + " - " + Core.Instance.TimeUtils.GetFormatedDateShortTime(Range.To.ToSelectedTimeZone());
                toolBarRenderer?.BGisDirty();
            }
            catch { }
        }

        protected virtual void SymbolController_OnDoDragDrop(object[] obj)
        {
            DoDragDrop(obj);
        }

        /// <summary>
        /// Accepts a dropped current-symbol object in addition to the base types.
        /// </summary>
        protected override List<Type> DragDropSupportedTypes
        {
            get
            {
                var dds = base.DragDropSupportedTypes;
                dds.Add(typeof(ICurrentSymbol));
                return dds;
            }
        }

        /// <summary>
        /// Reports the measured delay only in real-time mode when a delay is detected; otherwise it
        /// reports 0.
        /// </summary>
        private void DataLatencyObserver_OnStateChanged()
        {
            UpdateDelayState(DataMode == TimeSalesPanelDataMode.RealTime && dataLatencyObserver.HasDataDelay ? (int)dataLatencyObserver.DataLatency.TotalMilliseconds : 0);
        }

        #endregion Settings

        #region Hotkeys

        /// <summary>
        /// Panel hotkeys created with no key bound. Action ignores any sender that is not a
        /// TimeAndSales panel and dispatches on the hotkey id.
        /// </summary>
        protected class TimeAndSalesHotkey : Hotkey
        {
            private const string CLEAR_TABLE_HOT_KEY_ID = "CLEAR_TABLE_HOT_KEY";
            private const string AGGREGATE_TRADES_HOT_KEY_ID = "AGGREGATE_TRADES_HOT_KEY";

            public TimeAndSalesHotkey(HotkeyInformation hotkeyInfo) : base(hotkeyInfo)
            {
            }

            public override void Action(object sender)
            {
                base.Action(sender);
                if (!(sender is TimeAndSales panel))
                {
                    return;
                }
                switch (Information.Id)
                {
                    case CLEAR_TABLE_HOT_KEY_ID:
                        // Same as the Clear table menu item, including the reset of the
                        // aggregation state.
                        panel.OnClearTableItemClick(null);
                        break;
                    case AGGREGATE_TRADES_HOT_KEY_ID:
                        // Flips the master switch, which also sets every aggregation criterion to
                        // the new value.
                        panel.AggregateTrades = !panel.AggregateTrades;
                        break;
                }

            }

            public static Hotkey ClearAllHotkey()
            {
                return new TimeAndSalesHotkey(
                    new HotkeyInformation(NativeKey.None, NativeModifierKeys.None,
                    loc._("Clear table"), CLEAR_TABLE_HOT_KEY_ID));
            }

            public static Hotkey AggregateTradesHotkey()
            {
                return new TimeAndSalesHotkey(
                    new HotkeyInformation(NativeKey.None, NativeModifierKeys.None,
                    loc._("Aggregate trades"), AGGREGATE_TRADES_HOT_KEY_ID));
            }
        }

        #endregion Hotkeys
    }
}
