/*
 * Shows historical trades for a time range in an embedded Time & Sales table. Callers pass
 * LeftTime and RightTime through Populate, and a background task loads the trades. If the range
 * ends after the current time, the panel also listens to live quotes or trades until one arrives
 * at or past the range end. Setting Symbol switches the visible columns by volume type and resets
 * everything. The State property only picks the table's empty-table text, and a toolbar button
 * toggles a bar-selection flag that is raised to other plugins. Initialize must run first, because
 * the Symbol and IsBarSelectionAllowed setters use the table, toolbar and button it sets up.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers;
using TradingPlatform.PresentationLayer.Renderers.Table;
using TradingPlatform.PresentationLayer.Renderers.Toolbar;

namespace TimeAndSalesPanel
{
    public class TimeSalesEmbedded : TimeAndSales
    {
        /// <summary>
        /// Bounds of the last requested range. Reload sets them, and Symbol_NewQuote uses them to
        /// filter and end live updates.
        /// </summary>
        private DateTime Left;
        private DateTime Right;
        /// <summary>
        /// Token source of the load in progress. Each Reload replaces it, and CancelLoading cancels
        /// it and clears the field.
        /// </summary>
        private CancellationTokenSource tokenSource;
        private bool isBarSelectionAllowed = false;
        private ToolBarRenderer TopBar;
        private ToolBarRendererButtonItem BarSelect;
        private TimeSalesEmbeddedState state;
        /// <summary>
        /// Symbol whose events are attached right now, so unsubscribing detaches from that symbol
        /// even after Symbol has changed.
        /// </summary>
        private Symbol subscribedSymbol;
        /// <summary>
        /// Makes the unsubscribe and resubscribe steps happen as one unit, so at most one handler
        /// stays attached.
        /// </summary>
        private readonly object subscriptionLock = new object();

        /// <summary>
        /// Hides the base GetInfo. It declares the symbol-provider flag and the two event names
        /// that RizeEvent and SubscribeEvent use in this class.
        /// </summary>
        public new static PluginInfo GetInfo()
        {
            var windowParameters = NativeWindowParameters.Panel;
            windowParameters.BrowserUsageType = BrowserUsageType.Static;

            return new PluginInfo
            {
                Name = "TimeAndSalesEmbeddedPanel",
                WindowParameters = windowParameters,
                Title = "Embedded Time & Sales",
                FolderName = "TimeAndSalesPanel",
                CustomProperties = new Dictionary<string, object>{
                    { "SYMBOL_PROVIDER", true }
                },
                SupportedEvents = new string[] { "AllowBarSelectionChanged", "ExternalVisibleChanged" }
            };
        }

        /// <summary>
        /// The setter raises AllowBarSelectionChanged with the new value, syncs the button's
        /// checked look and marks the toolbar for redraw. It needs BarSelect and TopBar from
        /// Initialize.
        /// </summary>
        public bool IsBarSelectionAllowed
        {
            get
            {
                return isBarSelectionAllowed;
            }
            set
            {
                isBarSelectionAllowed = value;
                RizeEvent("AllowBarSelectionChanged", value);
                BarSelect.Checked = value;
                TopBar.BGisDirty();
            }
        }

        /// <summary>
        /// For TRUE_VOLUME symbols, columns 2, 3, 4 and 9 are shown and 5–8, 10 and 11 are hidden.
        /// Otherwise the sets swap, except that 10 and 11 are un-hidden but left not visible. Even
        /// a null symbol reaches ClearState and the Initial state below.
        /// </summary>
        protected override Symbol Symbol
        {
            get
            {
                return symbol;
            }
            set
            {
                symbol = value;
                if (symbol != null)
                {
                    if (symbol.VolumeType == SymbolVolumeType.TRUE_VOLUME)
                    {
                        table.columns[2].Hidden = false;
                        table.columns[2].Visible = true;
                        table.columns[3].Hidden = false;
                        table.columns[3].Visible = true;
                        table.columns[4].Hidden = false;
                        table.columns[4].Visible = true;
                        table.columns[9].Hidden = false;
                        table.columns[9].Visible = true;

                        table.columns[5].Hidden = true;
                        table.columns[5].Visible = false;
                        table.columns[6].Hidden = true;
                        table.columns[6].Visible = false;
                        table.columns[7].Hidden = true;
                        table.columns[7].Visible = false;
                        table.columns[8].Hidden = true;
                        table.columns[8].Visible = false;
                        table.columns[10].Hidden = true;
                        table.columns[10].Visible = false;
                        table.columns[11].Hidden = true;
                        table.columns[11].Visible = false;
                    }
                    else
                    {
                        table.columns[2].Hidden = true;
                        table.columns[2].Visible = false;
                        table.columns[3].Hidden = true;
                        table.columns[3].Visible = false;
                        table.columns[4].Hidden = true;
                        table.columns[4].Visible = false;
                        table.columns[9].Hidden = true;
                        table.columns[9].Visible = false;

                        table.columns[5].Hidden = false;
                        table.columns[5].Visible = true;
                        table.columns[6].Hidden = false;
                        table.columns[6].Visible = true;
                        table.columns[7].Hidden = false;
                        table.columns[7].Visible = true;
                        table.columns[8].Hidden = false;
                        table.columns[8].Visible = true;
                        table.columns[10].Hidden = false;
                        table.columns[10].Visible = false;
                        table.columns[11].Hidden = false;
                        table.columns[11].Visible = false;
                    }
                    // Pushes the new column flags to the table and its header menu, which lists
                    // the columns a user can toggle.
                    table.UpdateForceUpdateColumns();
                    table.UpdateHeaderContextMenu();
                }
                // Changing the symbol clears the rows, cancels any load and drops the live
                // subscription, so nothing from the old symbol stays.
                ClearState();
                State = TimeSalesEmbeddedState.Initial;
            }
        }

        /// <summary>
        /// Each state sets a matching no-data message and comment on the table. Loading puts the
        /// symbol's text into the message. Any other enum value leaves the messages as they were.
        /// </summary>
        public TimeSalesEmbeddedState State
        {
            get
            {
                return state;
            }
            set
            {
                state = value;

                switch (state)
                {
                    case TimeSalesEmbeddedState.Initial:
                        table.NoDataMessage = TradingPlatform.BusinessLayer.loc._("History time & sales");
                        table.NoDataComment = TradingPlatform.BusinessLayer.loc._("Click on chart to see history");
                        break;
                    case TimeSalesEmbeddedState.Loaded:
                        table.NoDataMessage = TradingPlatform.BusinessLayer.loc._("No data");
                        table.NoDataComment = TradingPlatform.BusinessLayer.loc._("Specified time range does contain data");
                        break;
                    case TimeSalesEmbeddedState.Loading:
                        table.NoDataMessage = TradingPlatform.BusinessLayer.loc._("Loading ") + Symbol + "...";
                        table.NoDataComment = TradingPlatform.BusinessLayer.loc._("It takes some time. Please wait");
                        break;
                }
            }
        }


        /// <summary>
        /// Sets the panel to history mode with latency tracking off, then builds the toolbar.
        /// IsBarSelectionAllowed is set last because its setter needs TopBar and BarSelect.
        /// </summary>
        public override void Initialize()
        {
            base.Initialize();

            State = TimeSalesEmbeddedState.Initial;
            dataLatencyObserver.IsActive = false;
            TimeFormat = TIME_FORMAT;
            coloringScheme = ColoringScheme.BySymbolDefault;
            this.DataMode = TimeSalesPanelDataMode.History;

            table.ShowTotal = true;

            this.table.RowsLimit = 0;
            this.table.RowAddingBehavior = TableRowAddingBehavior.AddRecordInTheEnd;
            this.table.AllowSorting = true;
            // Sorts on column 1 in descending order. Rows are added at the end, and the Resort
            // call after loading puts them back in order.
            this.table.SortIndex = 1;
            this.table.Asc = false;
            this.table.TableFormatTotal += Table_TableFormatTotal;
            table.ContextMenuItems.Add(new NativeMenuItem() { Text = "Export Data", Action = (a) => { ExportData(); } });

            table.NoDataGlyph = "\uE903";

            // Totals are a row count in column 1 and a sum in column 3. Table_TableFormatTotal
            // formats the sum.
            table.columns[1].ShowTotal = true;
            table.columns[1].TotalType = AdvancedDataGridViewTextBoxColumnTotalType.Count;
            table.columns[1].TotalText = "Count: ";

            table.columns[3].ShowTotal = true;
            table.columns[3].TotalType = AdvancedDataGridViewTextBoxColumnTotalType.Sum;

            table.UpdateForceUpdateColumns();

            TopBar = new ToolBarRenderer(Window);
            TopBar.AddItem(BarSelect = new ToolBarRendererButtonItem()
            {
                ContentType = ToolBarRendererButtonItemContentType.Text,
                ColorStyle = ToolBarRendererButtonItemColorStyle.OnlyBackground,
                Width = 75,
                Height = 20,
                Text = "BAR SELECT",
                TextCorrectionY = -2
            });

            TopBar.Padding = new NativeThickness(5d, 5d, 5d, 5d);
            BarSelect.OnMouseClick += BarSelect_OnMouseClick;

            // Each time another plugin raises ExternalVisibleChanged, bar selection goes back to
            // allowed, not toggled.
            SubscribeEvent("ExternalVisibleChanged", (IPlugin p, object[] a) =>
            {
                IsBarSelectionAllowed = true;
            });
            IsBarSelectionAllowed = true;
        }

        /// <summary>
        /// Formats only the column 3 sum, as a quantity in lots or units based on the symbol type.
        /// It gives null for other columns, and also when FormattedValueProvider is not set.
        /// </summary>
        private string Table_TableFormatTotal(double value, int column, TableGroupRow groupRow)
        {
            if (column == 3)
            {
                return FormattedValueProvider?.FormatQuantity(value, Symbol, Application.Instance.NeedDisplayQuantityInLots(Symbol.SymbolType));
            }
            return null;
        }

        /// <summary>
        /// Only cancels the token and drops the field. A running Reload kept its own reference, so
        /// it still sees the cancellation and stops at its next check.
        /// </summary>
        public void CancelLoading()
        {
            if (tokenSource != null)
            {
                tokenSource.Cancel();
                tokenSource = null;
            }
        }

        /// <summary>
        /// The table is cleared first, then loading is cancelled, then live events are detached.
        /// Any later row adds come from a fresh load.
        /// </summary>
        private void ClearState()
        {
            table?.ClearAll();
            CancelLoading();
            UnsubscribeFromRealTimeQuotes();
        }

        /// <summary>
        /// Runs on a background task from Populate. It shows Loading, cancels the previous load via
        /// ClearState, then fetches tick history. A null symbol goes straight to Loaded with an
        /// empty table.
        /// </summary>
        private void Reload(DateTime left, DateTime right)
        {
            State = TimeSalesEmbeddedState.Loading;
            ClearState();

            Left = left;
            Right = right;

            if (Symbol == null)
            {
                State = TimeSalesEmbeddedState.Loaded;
                return;
            }
            // If the range runs past now, history is capped at now and live events fill the rest.
            // Example: left 10:00, right 10:05, now 10:03 gives a history request from 09:59:59 to
            // 10:03:01, then live items until one arrives at or after 10:05.
            DateTime verifiedTime = right;
            var utcNow = Core.Instance.TimeUtils.DateTimeUtcNow;
            if (right > utcNow)
            {
                SubscribeForRealTimeQuotes(Symbol);
                verifiedTime = utcNow;
            }

            // The local shadows the field, so this load checks its own token even if a newer
            // Reload has replaced the field.
            var tokenSource = new CancellationTokenSource();
            this.tokenSource = tokenSource;

            // TRUE_VOLUME symbols load last-trade ticks, others load bid ticks. This matches the
            // NewLast or NewQuote event chosen for live updates.
            var ind = Symbol.VolumeType;
            var h = Symbol.GetHistory(new HistoryRequestParameters
            {
                Symbol = Symbol,
                FromTime = Left.AddSeconds(-1),
                ToTime = verifiedTime.AddSeconds(1),
                Aggregation = new HistoryAggregationTick(ind == SymbolVolumeType.TRUE_VOLUME ? HistoryType.Last : HistoryType.Bid),
                CancellationToken = tokenSource.Token
            });

            // If the load was cancelled during the history request, it returns without touching
            // the table.
            if (tokenSource.IsCancellationRequested)
            {
                return;
            }

            var deltaCalculationType = Symbol.GetDeltaCalculationTypeForHistory(TradingPlatform.BusinessLayer.Period.TICK1);

            table.SuspendDrawing = true;
            try
            {
                for (int i = 0; i < h.Count; i++)
                {
                    // Checks cancellation only every 50 items to keep the loop cheap. Returning
                    // here still runs the finally block.
                    if (i % 50 == 0 && tokenSource.Token.IsCancellationRequested)
                    {
                        return;
                    }

                    var item = h[i, SeekOriginHistory.Begin];
                    // The request was padded by a second on each side, so items outside the exact
                    // left–right range are dropped here.
                    if (item.TimeLeft < left || item.TimeLeft > right)
                    {
                        continue;
                    }

                    TimeAndSalesBusinessObject tradesItem = null;

                    if (ind == SymbolVolumeType.TRUE_VOLUME)
                    {
                        tradesItem = new TimeAndSalesBusinessObject((item as HistoryItemLast), Symbol);
                    }
                    else
                    {
                        tradesItem = new TimeAndSalesBusinessObject((item as HistoryItemTick), Symbol);
                    }

                    // When NeedAggregate merges this trade into the previous one, the size is
                    // added to the earlier object and its row is redrawn instead of a new row
                    // being added. prevLastBusinessObject and prevAggregatedRow are shared with
                    // Symbol_NewQuote.
                    if (AggregateTrades)
                    {
                        if (tradesItem.Last != null)
                        {
                            if (NeedAggregate(prevLastBusinessObject, tradesItem))
                            {
                                prevLastBusinessObject.Size += tradesItem.Size.Value;

                                // last event was also an aggregated trade, save the item and continue;
                                if (prevAggregatedRow != null)
                                {
                                    prevAggregatedRow.FillRowByItem(prevAggregatedRow.item);
                                    continue;
                                }

                                tradesItem = prevLastBusinessObject;
                            }
                        }
                    }

                    // The row's text color comes from the trade's coloring type, using the delta
                    // calculation type for 1-tick history.
                    var row = AddItemToTable(tradesItem);
                    row.ForeColor = GetTradeRowColor(GetTradeItemColoringType(tradesItem, deltaCalculationType), this);
                    prevLastBusinessObject = tradesItem;
                    prevAggregatedRow = row;
                }
            }
            finally
            {
                // Turns drawing back on and resorts after the rows have been added, even on an
                // early return.
                table?.SuspendDrawing = false;
                table?.Resort();
            }

            State = TimeSalesEmbeddedState.Loaded;
        }

        /// <summary>
        /// Detaches any earlier handler first under the lock, then attaches to NewLast or NewQuote
        /// by volume type and remembers the symbol.
        /// </summary>
        private void SubscribeForRealTimeQuotes(Symbol symbol)
        {
            if (symbol == null)
                return;

            lock (subscriptionLock)
            {
                // Calling this inside the lock is allowed because C# lock (Monitor) is reentrant
                // on the same thread.
                UnsubscribeFromRealTimeQuotes();

                if (symbol.VolumeType == SymbolVolumeType.TRUE_VOLUME)
                {
                    symbol.NewLast += Symbol_NewQuote;
                }
                else
                {
                    symbol.NewQuote += Symbol_NewQuote;
                }

                this.subscribedSymbol = symbol;
            }
        }

        /// <summary>
        /// Picks the event to detach from the remembered symbol's volume type, so it always removes
        /// the handler from the event it was added to.
        /// </summary>
        private void UnsubscribeFromRealTimeQuotes()
        {
            lock (subscriptionLock)
            {
                if (subscribedSymbol == null)
                    return;

                if (subscribedSymbol.VolumeType == SymbolVolumeType.TRUE_VOLUME)
                {
                    subscribedSymbol.NewLast -= Symbol_NewQuote;
                }
                else
                {
                    subscribedSymbol.NewQuote -= Symbol_NewQuote;
                }

                this.subscribedSymbol = null;
            }
        }

        /// <summary>
        /// Handles live items for a range that ends in the future. Items before Left are ignored,
        /// and the first one at or after Right ends the subscription. Quote items are always added
        /// as their own rows, while Last items can be merged like in Reload.
        /// </summary>
        private void Symbol_NewQuote(Symbol symbol, MessageQuote quote)
        {
            if (quote == null)
            {
                return;
            }

            if (quote.Time >= Right)
            {
                UnsubscribeFromRealTimeQuotes();
                return;
            }

            if (quote.Time < Left)
            {
                return;
            }

            TimeAndSalesBusinessObject tradesItem = null;

            if (quote is Quote)
            {
                tradesItem = new TimeAndSalesBusinessObject(quote as Quote, Symbol);

                var row = AddItemToTable(tradesItem);
                // Live rows use the DeltaCalculationType property, while history rows use the
                // 1-tick delta type from the symbol.
                row.ForeColor = GetTradeRowColor(GetTradeItemColoringType(tradesItem, DeltaCalculationType), this);
            }
            else if (quote is Last)
            {
                var l = quote as Last;
                tradesItem = new TimeAndSalesBusinessObject(l, Symbol);
                if (AggregateTrades)
                {
                    if (NeedAggregate(prevLastBusinessObject, tradesItem))
                    {
                        prevLastBusinessObject.Size += l.Size;

                        // last event was also an aggregated trade, save the item and update row;
                        if (prevAggregatedRow != null)
                        {
                            prevAggregatedRow.FillRowByItem(prevAggregatedRow.item);
                            // No row was added, so the table is marked for redraw to show the
                            // updated size.
                            table.BGIsDirty();
                            return;
                        }

                        tradesItem = prevLastBusinessObject;

                    }

                    var row = AddItemToTable(tradesItem);
                    row.ForeColor = GetTradeRowColor(GetTradeItemColoringType(tradesItem, DeltaCalculationType), this);

                    prevLastBusinessObject = tradesItem;
                    prevAggregatedRow = row;
                }
                else
                {
                    var row = AddItemToTable(tradesItem);
                    row.ForeColor = GetTradeRowColor(GetTradeItemColoringType(tradesItem, DeltaCalculationType), this);
                }
            }
        }

        /// <summary>
        /// A FormattedValueProvider argument replaces the current one only when present. When both
        /// LeftTime and RightTime are dates, a range load starts on a background task. Without them
        /// the base handles the arguments, and totals are turned on again at the end.
        /// </summary>
        public override void Populate(PluginParameters args = null)
        {
            var fvp = args?.GetParam("FormattedValueProvider") as IFormattedValueProvider;
            if (fvp != null)
                FormattedValueProvider = fvp;

            if (args?.GetParam("LeftTime") is DateTime left && args?.GetParam("RightTime") is DateTime right)
            {
                // If both bounds equal DateTime.MaxValue, the panel clears and returns to the
                // Initial prompt instead of loading.
                if (left == right && left == DateTime.MaxValue)
                {
                    ClearState();
                    State = TimeSalesEmbeddedState.Initial;
                    return;
                }
                Task.Factory.StartNew(() => { Reload(left, right); });
            }
            else
            {
                base.Populate(args);
            }

            this.table.ShowTotal = true;
        }

        /// <summary>
        /// Overridden with an empty body, so rows can't be dragged out of this panel.
        /// </summary>
        protected override void Table_OnDoDragDrop(object[] obj)
        {
            //do nothing
        }

        /// <summary>
        /// Cancels loading and detaches live events before disposing the toolbar and the base
        /// panel.
        /// </summary>
        public override void Dispose()
        {
            ClearState();
            TopBar?.Dispose();
            base.Dispose();
        }

        protected override void OnLayoutUpdated()
        {
            base.OnLayoutUpdated();

            if (table != null)
            {
                // The 30-pixel top margin matches the toolbar height set below, so the table sits
                // right under the toolbar.
                table.Layout.Margin = NonClientMargin.AddTop(30);
            }

            if (TopBar != null)
            {
                TopBar.Layout.VerticalAlignment = NativeVerticalAlignment.Top;
                TopBar.Layout.Height = 30;
            }
        }

        /// <summary>
        /// Each click flips the flag, and the setter raises the event and updates the button.
        /// </summary>
        private void BarSelect_OnMouseClick(ToolBarRendererBaseItem obj)
        {
            IsBarSelectionAllowed = !IsBarSelectionAllowed;
        }

        protected override void ShowContextMenu(NativeContextMenu contextMenu)
        {
            base.ShowContextMenu(contextMenu);
            // Hides the rollover item that the base menu adds, after the base has built the menu.
            rolloverMI.Visible = false;
        }
    }
}
