/*
 * Shows a trading panel in which an underlying instrument is picked on a toolbar and the table is
 * filled with the binary option strikes of one series of that underlier, one row per strike with a
 * yes (call) side and a no (put) side. Picking a symbol runs SymbolToolbarItem_ValueChanged, which
 * loads the series and strikes from Core and builds the rows. Button presses in the table come
 * back through Table_AfterButtonItem, which either buys one contract side with a market order or
 * closes that side's positions on the current account. Initialize must run before Settings,
 * Localize, layout or timer calls, because those use the toolbar, Level1 bar and table without
 * null checks.
 */
namespace EventTradingPanel
{
    using System;
    using System.Collections.Generic;
    using System.Drawing;
    using System.Linq;
    using System.Threading.Tasks;

    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Utils;
    using TradingPlatform.PresentationLayer;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
    using TradingPlatform.PresentationLayer.Renderers;
    using TradingPlatform.PresentationLayer.Renderers.Level1Bar;
    using TradingPlatform.PresentationLayer.Renderers.Table;
    using TradingPlatform.PresentationLayer.Renderers.Toolbar;

    /// <summary>
    /// Plugin that owns a toolbar (symbol, account and a status label), a Level1 bar and the
    /// strikes table, and wires their events to order placement and position closing.
    /// </summary>
    public sealed class EventTradingPanel : Plugin, IAccountHolder, ICurrentSymbol
    {
        /// <summary>
        /// Quantity in lots used for every order this panel places; it stays 0 until a symbol is
        /// chosen, then takes that symbol's MinLot, and it is also restored from settings.
        /// </summary>
        private double orderQuantity;

        private ToolBarRenderer toolBarRenderer;
        private ToolBarRendererSymbolItem symbolToolbarItem;
        private ToolBarRendererAccountItem accountToolbarItem;
        /// <summary>
        /// Status label in the toolbar that shows loading progress while strikes are fetched;
        /// SetProcessingText clears it when loading ends.
        /// </summary>
        private ToolBarRendererLabelItem processingTextToolbarItem;

        private Level1BarManager level1BarManager;

        private Table table;

        /// <summary>
        /// Builds the static plugin description; AllowDrop lets symbols be dropped on the window,
        /// and the ALLOW_MANUAL_CREATION property is passed as true in the custom properties.
        /// </summary>
        public static PluginInfo GetInfo()
        {
            NativeWindowParameters windowParameters = NativeWindowParameters.Panel;
            windowParameters.AllowDrop = true;
            windowParameters.BrowserUsageType = BrowserUsageType.NativeBrowsers;

            return new PluginInfo
            {
                Name = nameof(EventTradingPanel),
                Title = loc.key("Event trading"),
                Group = PluginGroup.Trading,
                ShortName = "EvT",
                SortIndex = 30,
                WindowParameters = windowParameters,
                CustomProperties = new Dictionary<string, object>
                {
                    {"ALLOW_MANUAL_CREATION", true}
                }
            };
        }

        public IFormattedValueProvider FormattedValueProvider { get; private set; }

        /// <summary>
        /// Forwards to the symbol toolbar item; before Initialize creates it, the getter yields
        /// null and the setter silently does nothing.
        /// </summary>
        public override Symbol CurrentSymbol
        {
            get => symbolToolbarItem?.CurrentSymbol;
            set
            {
                if (symbolToolbarItem == null)
                {
                    return;
                }
                symbolToolbarItem.CurrentSymbol = value;
            }
        }

        /// <summary>
        /// Forwards to the account toolbar item with the same null guard as CurrentSymbol, so
        /// setting an account before Initialize is dropped.
        /// </summary>
        public override Account CurrentAccount
        {
            get => accountToolbarItem?.SelectedAccount;
            set
            {
                if (accountToolbarItem == null)
                {
                    return;
                }
                accountToolbarItem.SelectedAccount = value;
            }
        }

        /// <summary>
        /// Persisted settings are the base settings plus four entries: the table's own settings,
        /// the lot quantity, the formatted value provider settings and the Level1 bar settings,
        /// each under a fixed key that the setter looks up again.
        /// </summary>
        public override IList<SettingItem> Settings
        {
            get
            {
                IList<SettingItem> settings = base.Settings;

                settings.Add(new SettingItemGroup(nameof(Table), table.Settings));

                // Minimum = 1 limits what the settings editor accepts; PlaceOrder still checks the
                // value against the symbol's MinLot, MaxLot and LotStep.
                settings.Add(new SettingItemDouble(nameof(orderQuantity), orderQuantity)
                {
                    Text = loc._("Quantity (lots)"),
                    SortIndex = 70,
                    Minimum = 1
                });

                settings.Add(new SettingItemGroup("FormattedValueProviderSI", FormattedValueProvider.GetSettings(10)));

                settings.Add(new SettingItemGroup("Level1BarSettings", level1BarManager.Settings));

                return settings;
            }

            // Each key is applied only when it is present, so a saved layout that lacks an entry
            // keeps the current value for it.
            set
            {
                base.Settings = value;
                SettingsHolder h = new SettingsHolder(value);
                SettingItem item;

                if (h.TryGetValue(nameof(Table), out item))
                {
                    table.Settings = item.Value as IList<SettingItem>;
                }

                // Level1panelVisible is read here when present but the getter does not write it,
                // so it only comes from settings saved elsewhere; assigning it also relayouts the
                // window.
                if (h.TryGetValue(nameof(Level1panelVisible), out item))
                {
                    this.Level1panelVisible = (bool)item.Value;
                }

                if (h.TryGetValue(nameof(orderQuantity), out item))
                {
                    // The stored value is unboxed straight to double, so the saved item must hold
                    // a double.
                    orderQuantity = (double)item.Value;
                }

                if (h.TryGetValue("FormattedValueProviderSI", out item))
                {
                    if (item?.Value is IList<SettingItem> settings)
                    {
                        ((ICustomizable)FormattedValueProvider).Settings = settings;
                    }
                }

                if (h.TryGetValue("Level1BarSettings", out item))
                {
                    if (item.Value is IList<SettingItem> level1BarManagerSettings)
                    {
                        level1BarManager.Settings = level1BarManagerSettings;
                        // The Level1 bar's height can change with its settings, so the layout is
                        // recomputed on the window thread right after applying them.
                        this.Window.Invoke(this.OnLayoutUpdated);
                    }
                }

                // Runs after all settings are applied so the column colouring reflects the
                // restored table settings.
                table.ColorColumns();
            }
        }

        public event Action AccountChanged;

        /// <summary>
        /// Default window is three unit widths by two unit heights.
        /// </summary>
        public override Size DefaultSize => new(UnitSize.Width * 3, UnitSize.Height * 2);

        /// <summary>
        /// Showing or hiding the Level1 bar changes how far the table is pushed down, so the setter
        /// triggers a layout pass on the window thread.
        /// </summary>
        private bool Level1panelVisible
        {
            get => level1BarManager.Visible;

            set
            {
                level1BarManager.Visible = value;
                this.Window.Invoke(this.OnLayoutUpdated);
            }
        }

        protected override ToolBarRenderer TopToolBar => toolBarRenderer;

        /// <summary>
        /// Creation order matters: the formatted value provider is made first because the Level1
        /// bar is given it, and the table is built last so the column setup below can address its
        /// columns by index.
        /// </summary>
        public override void Initialize()
        {
            base.Initialize();

            FormattedValueProvider = new FormattedValueProvider();

            toolBarRenderer = new ToolBarRenderer(Window);
            toolBarRenderer.Initialize();
            toolBarRenderer.Padding = new NativeThickness(3, 5, 0, 5);
            toolBarRenderer.ContextMenuReady += ShowContextMenu;

            // The symbol picker excludes binary options, so the user picks an underlier and the
            // binary options are found through its series.
            toolBarRenderer.AddItem(symbolToolbarItem = new ToolBarRendererSymbolItem
            {
                Filtration = new SymbolLookupViewControllerFiltration
                {
                    FiltrationType = SymbolLookupViewControllerFiltrationType.AllSymbolTypesExceptExplicitlyListed,
                    SymbolTypelist = new List<SymbolType> { SymbolType.Option_Binary }
                },
                ItemType = ToolBarRendererSymbolItemType.CurrentInstrument,
                Padding = 5
            });
            symbolToolbarItem.ValueChanged += SymbolToolbarItem_ValueChanged;
            symbolToolbarItem.OnDoDragDrop += this.SymbolController_OnDoDragDrop;

            toolBarRenderer.AddItem(accountToolbarItem = new ToolBarRendererAccountItem { Padding = 5, Owner = this });
            accountToolbarItem.ValueChanged += AccountToolbarItem_ValueChanged;

            toolBarRenderer.AddItem(processingTextToolbarItem = new ToolBarRendererLabelItem
            {
                Height = 16,
                HorizontalAligment = ToolBarRendererBaseItemHorizontalAligment.Left,
                ForeColor = Color.FromArgb(50, 219, 135),
                Padding = 5
            });

            level1BarManager = new Level1BarManager(Window) { FormattedValueProvider = FormattedValueProvider };
            level1BarManager.Initialize();
            // The Level1 bar can open the panel settings at its own group and ask for a relayout,
            // which is marshalled to the window thread.
            level1BarManager.OpenSettings = () => ShowPanelSettings("Level1 bar");
            level1BarManager.LayoutUpdateRequest = () => Window.Invoke(OnLayoutUpdated);

            table = new Table(Window);
            // Passing an empty EventTradingTableItem lets the table build its columns from that
            // item type; the indices used below refer to those columns.
            table.Initialize(new EventTradingTableItem());

            table.ContextMenuReady += ShowContextMenu;
            table.TableFilterMenuReady += this.ShowFilterMenu;

            table.AfterButtonItem += Table_AfterButtonItem;

            // Reordering and sorting are turned off so each column index keeps its meaning, which
            // the button handling and header renaming rely on.
            table.AllowColumnsReordering = false;
            table.AllowSorting = false;

            table.TableSelectionType = TableSelectionType.None;

            // Columns 1, 6, 7 and 12 are centred because they become the buy and close buttons of
            // each row.
            table.columns[1].ContentAlignment = DataGridViewContentAlignment.MiddleCenter;
            table.columns[7].ContentAlignment = DataGridViewContentAlignment.MiddleCenter;
            table.columns[6].ContentAlignment = DataGridViewContentAlignment.MiddleCenter;
            table.columns[12].ContentAlignment = DataGridViewContentAlignment.MiddleCenter;

            // Columns 3 to 5 and 9 to 11, the P/L and fee columns of each side, are coloured
            // through their text.
            table.columns[3].ColouringMode = ColouringModes.Text;
            table.columns[4].ColouringMode = ColouringModes.Text;
            table.columns[5].ColouringMode = ColouringModes.Text;

            table.columns[9].ColouringMode = ColouringModes.Text;
            table.columns[10].ColouringMode = ColouringModes.Text;
            table.columns[11].ColouringMode = ColouringModes.Text;
        }

        /// <summary>
        /// When no account is chosen yet, the symbol's default account is tried first and then the
        /// first account known to Core; with no symbol and no accounts the selection stays null.
        /// </summary>
        public override void Populate(PluginParameters args = null)
        {
            base.Populate(args);

            if (CurrentAccount == null)
            {
                accountToolbarItem.SelectedAccount = CurrentSymbol?.GetDefaultAccount() ?? Core.Instance.Accounts.FirstOrDefault();
            }
        }

        /// <summary>
        /// Arranges the settings dialog into View, Columns and Level1 bar groups, and nests one
        /// group per table column under Columns, sorted by the numbers passed (40 to 160).
        /// </summary>
        public override void ProcessSettingsVisualGroups(IList<SettingItem> settings)
        {
            base.ProcessSettingsVisualGroups(settings);

            SettingItemVisualGroup viewVisualGroup = new SettingItemVisualGroup(loc._("View"), 10);
            SettingItemVisualGroup columnsVisualGroup = new SettingItemVisualGroup(loc._("Columns"), 20);
            SettingItemVisualGroup level1VisualGroup = new SettingItemVisualGroup(loc._("Level1 bar"), 30);

            SettingItemVisualGroup eventVisualGroup = new SettingItemVisualGroup(loc._("Event"), 40, columnsVisualGroup);
            SettingItemVisualGroup callVisualGroup = new SettingItemVisualGroup(loc._("Yes"), 50, columnsVisualGroup);
            SettingItemVisualGroup callQuantityVisualGroup = new SettingItemVisualGroup(loc._("QNT"), 60, columnsVisualGroup);
            SettingItemVisualGroup callGrossProfitLossVisualGroup = new SettingItemVisualGroup(loc._("Gross P/L"), 70, columnsVisualGroup);
            SettingItemVisualGroup callFeeVisualGroup = new SettingItemVisualGroup(loc._("Fee"), 80, columnsVisualGroup);
            SettingItemVisualGroup callNetProfitLossVisualGroup = new SettingItemVisualGroup(loc._("Net P/L"), 90, columnsVisualGroup);
            SettingItemVisualGroup callCloseVisualGroup = new SettingItemVisualGroup(loc._("Yes close"), 100, columnsVisualGroup);
            SettingItemVisualGroup putVisualGroup = new SettingItemVisualGroup(loc._("No"), 110, columnsVisualGroup);
            SettingItemVisualGroup putQuantityVisualGroup = new SettingItemVisualGroup(loc._("QNT"), 120, columnsVisualGroup);
            SettingItemVisualGroup putGrossProfitLossVisualGroup = new SettingItemVisualGroup(loc._("Gross P/L"), 130, columnsVisualGroup);
            SettingItemVisualGroup putFeeVisualGroup = new SettingItemVisualGroup(loc._("Fee"), 140, columnsVisualGroup);
            SettingItemVisualGroup putNetProfitLossVisualGroup = new SettingItemVisualGroup(loc._("Net P/L"), 150, columnsVisualGroup);
            SettingItemVisualGroup putCloseVisualGroup = new SettingItemVisualGroup(loc._("No close"), 160, columnsVisualGroup);

            // Each call finds the item by the path Table, then Columns, then the column's name,
            // and puts it in its group; the names must match the table's column names.
            settings.ApplyVisualGroup(eventVisualGroup, nameof(Table), "Columns", "Event");
            settings.ApplyVisualGroup(callVisualGroup, nameof(Table), "Columns", "Yes");
            settings.ApplyVisualGroup(callQuantityVisualGroup, nameof(Table), "Columns", "Yes Qnt");
            settings.ApplyVisualGroup(callGrossProfitLossVisualGroup, nameof(Table), "Columns", "Yes Gross P/L");
            settings.ApplyVisualGroup(callFeeVisualGroup, nameof(Table), "Columns", "Yes Fee");
            settings.ApplyVisualGroup(callNetProfitLossVisualGroup, nameof(Table), "Columns", "Yes Net P/L");
            settings.ApplyVisualGroup(callCloseVisualGroup, nameof(Table), "Columns", "Yes close");
            settings.ApplyVisualGroup(putVisualGroup, nameof(Table), "Columns", "No");
            settings.ApplyVisualGroup(putQuantityVisualGroup, nameof(Table), "Columns", "No Qnt");
            settings.ApplyVisualGroup(putGrossProfitLossVisualGroup, nameof(Table), "Columns", "No Gross P/L");
            settings.ApplyVisualGroup(putFeeVisualGroup, nameof(Table), "Columns", "No Fee");
            settings.ApplyVisualGroup(putNetProfitLossVisualGroup, nameof(Table), "Columns", "No Net P/L");
            settings.ApplyVisualGroup(putCloseVisualGroup, nameof(Table), "Columns", "No close");
            settings.ApplyVisualGroup(level1VisualGroup, "Level1BarSettings");
        }

        /// <summary>
        /// Stacks the toolbar, Level1 bar and table from the top; for example, with the toolbar
        /// shown and a Level1 panel 40 high, the Level1 bar starts 30 below the non-client top and
        /// the table 70 below it.
        /// </summary>
        protected override void OnLayoutUpdated()
        {
            base.OnLayoutUpdated();

            int toolBarHeight = ShowToolBar ? 30 : 0;
            int task1PanelHeight = level1BarManager.Visible ? level1BarManager.PanelHeight : 0;

            // The Level1 bar sits 3 in from the left and right edges, directly under the toolbar.
            level1BarManager?.OnLayoutUpdated(new NativeThickness(3, NonClientMargin.AddTop(toolBarHeight).Top, 3, 0), 5, task1PanelHeight);

            if (toolBarRenderer != null)
            {
                toolBarRenderer.Layout.Margin = NonClientMargin;
                toolBarRenderer.Layout.VerticalAlignment = NativeVerticalAlignment.Top;
                toolBarRenderer.Layout.Height = 30;
            }

            if (table != null)
            {
                // The table fills what remains below the toolbar and the Level1 panel.
                table.Layout.Margin = NonClientMargin.AddTop(toolBarHeight + task1PanelHeight);
            }
        }

        /// <summary>
        /// Unsubscribes the handlers attached in Initialize before disposing each part, so no event
        /// reaches a disposed panel; base.Dispose runs last.
        /// </summary>
        public override void Dispose()
        {
            if (this.symbolToolbarItem != null)
            {
                this.symbolToolbarItem.ValueChanged -= SymbolToolbarItem_ValueChanged;
                this.symbolToolbarItem.OnDoDragDrop -= this.SymbolController_OnDoDragDrop;
            }

            if (this.accountToolbarItem != null)
            {
                this.accountToolbarItem.ValueChanged -= AccountToolbarItem_ValueChanged;
            }

            toolBarRenderer?.Dispose();
            level1BarManager?.Dispose();

            if (table != null)
            {
                table.ContextMenuReady -= ShowContextMenu;
                table.TableFilterMenuReady -= this.ShowFilterMenu;
                table.AfterButtonItem -= Table_AfterButtonItem;

                table.Dispose();
            }

            base.Dispose();
        }

        public override void Localize()
        {
            base.Localize();

            level1BarManager?.Localize();

            table?.Localize();

            // After the table's own localization, the quantity, gross P/L, fee and net P/L headers
            // of both sides (columns 2 to 5 and 8 to 11) get short shared captions.
            table.columns[2].HeaderText = loc._("Qnt");
            table.columns[3].HeaderText = loc._("Gross P/L");
            table.columns[4].HeaderText = loc._("Fee");
            table.columns[5].HeaderText = loc._("Net P/L");

            table.columns[8].HeaderText = loc._("Qnt");
            table.columns[9].HeaderText = loc._("Gross P/L");
            table.columns[10].HeaderText = loc._("Fee");
            table.columns[11].HeaderText = loc._("Net P/L");
        }

        public override void OnThemeChanged()
        {
            base.OnThemeChanged();

            toolBarRenderer?.OnThemeChanged();
            level1BarManager?.OnThemeChanged();
            table?.OnThemeChanged();
        }

        /// <summary>
        /// Each tick refreshes the Level1 bar, copies the table font to it so both use the same
        /// font, and then updates the table.
        /// </summary>
        public override void OnAsyncTimer()
        {
            base.OnAsyncTimer();

            level1BarManager?.OnTimerTick();
            level1BarManager.DefaultFont = table?.Font;
            table?.OnTickAsync();
        }

        /// <summary>
        /// Runs on the window thread through InvokeAsync, shows or hides the toolbar to match
        /// ShowToolBar and then recomputes the layout, since the toolbar's height changes where the
        /// table starts.
        /// </summary>
        private void UpdateToolBarVisibility()
        {
            this.Window.InvokeAsync(() =>
            {
                if (toolBarRenderer != null)
                {
                    toolBarRenderer.Visible = this.ShowToolBar;
                }
                this.OnLayoutUpdated();

                return true;
            });
        }

        /// <summary>
        /// Rebuilds the strikes table for the newly picked underlier; every step is reported in the
        /// toolbar label, and the label is cleared in finally whether loading succeeded, stopped
        /// early or failed.
        /// </summary>
        private void SymbolToolbarItem_ValueChanged()
        {
            Symbol currentSymbol = symbolToolbarItem.CurrentSymbol;

            if (level1BarManager != null)
            {
                level1BarManager.Symbol = currentSymbol;
            }

            // Gives the quantity a starting value from the first picked symbol; a quantity already
            // set or restored from settings is kept.
            if (this.orderQuantity == 0 && currentSymbol != null)
            {
                this.orderQuantity = this.CurrentSymbol.MinLot;
            }

            // For a null or fictitious symbol the method returns before ClearAll, so the rows of
            // the previous symbol remain in the table.
            if (currentSymbol == null || currentSymbol.State == BusinessObjectState.Fictitious) return;

            SetProcessingText("Binary options loading...");

            try
            {
                table.ClearAll();

                SetProcessingText("Loading series...");

                IList<OptionSerie> seriesList = Core.Instance.GetOptionSeries(
                    new GetOptionSeriesRequestParameters
                    {
                        ConnectionId = currentSymbol.ConnectionId,
                        UnderlierId = currentSymbol.Id,
                        ExchangeId = currentSymbol.Exchange.Id
                    });

                SetProcessingText("Search current binary options serie...");
                // Of the binary series, the one with the latest expiration date is used; with no
                // binary series the method returns and leaves the table empty.
                OptionSerie seriesFirst = seriesList
                    .Where(s => s.SerieType == OptionSerieType.Binary)
                    .OrderByDescending(s => s.ExpirationDate)
                    .FirstOrDefault();

                if (seriesFirst == null)
                {
                    return;
                }

                SetProcessingText($"Loading strikes for {seriesFirst.VisualName}...");

                IList<Symbol> strikes = Core.Instance.GetStrikes(seriesFirst);

                if (!strikes.Any())
                {
                    return;
                }

                SetProcessingText($"Process strikes for {seriesFirst.VisualName}...");

                // Calls and puts are keyed by strike price; ToDictionary throws on a repeated
                // strike within one side, and that exception ends in the catch below and is
                // logged.
                Dictionary<double, Symbol> callStrikes = strikes
                    .Where(s => s.OptionType == OptionType.Call)
                    .ToDictionary(s => s.StrikePrice, s => s);

                Dictionary<double, Symbol> putStrikes = strikes
                    .Where(s => s.OptionType == OptionType.Put)
                    .ToDictionary(s => s.StrikePrice, s => s);

                // Drawing is suspended while rows are added so the table is not redrawn once per
                // strike.
                table.SuspendDrawing = true;

                // Every strike that has a call, a put or both gets one row, from the highest
                // strike down; for strikes 110, 100 and 90 the rows read 110, 100, 90, and a
                // strike with only a call gets a null put.
                foreach (double strike in callStrikes.Keys.Union(putStrikes.Keys).OrderByDescending(t => t).ToArray())
                {
                    callStrikes.TryGetValue(strike, out Symbol call);
                    putStrikes.TryGetValue(strike, out Symbol put);

                    EventTradingTableItem item = new EventTradingTableItem(put, call, this);

                    TableRow row = table.AddItem(item);

                    // Cells 1 and 7 become the yes and no buy buttons and cells 6 and 12 the close
                    // buttons; the indices must agree with the cases in Table_AfterButtonItem.
                    row.cells[1].ReadOnly = false;
                    row.cells[1].QuickTableEditingInfo = new TableEditingInfo { ControlType = ControlType.Button, ButtonColor = TableEditingInfoButtonColor.Call };
                    row.cells[6].ReadOnly = false;
                    row.cells[6].QuickTableEditingInfo = new TableEditingInfo { ControlType = ControlType.Button, ButtonColor = TableEditingInfoButtonColor.PutDisabled };
                    row.cells[7].ReadOnly = false;
                    row.cells[7].QuickTableEditingInfo = new TableEditingInfo { ControlType = ControlType.Button, ButtonColor = TableEditingInfoButtonColor.Put };
                    row.cells[12].ReadOnly = false;
                    row.cells[12].QuickTableEditingInfo = new TableEditingInfo { ControlType = ControlType.Button, ButtonColor = TableEditingInfoButtonColor.PutDisabled };

                    // Sets up the close cells of the new row through the table item, after the
                    // button cells are configured.
                    item.UpdateCloseCells();
                }

                table.SuspendDrawing = false;

                table.Resort();
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
            finally
            {
                SetProcessingText(string.Empty);
            }
        }

        /// <summary>
        /// Raises AccountChanged so subscribers can react to a new account being selected.
        /// </summary>
        private void AccountToolbarItem_ValueChanged()
        {
            this.AccountChanged?.Invoke();
        }

        /// <summary>
        /// Receives the pressed button's column index from the table and turns it into an order or
        /// a close for one side of the row; rows whose data is not a pair of symbols are ignored.
        /// </summary>
        private void Table_AfterButtonItem(TableItem item, int index)
        {
            Tuple<Symbol, Symbol> dataObject = item?.DataObject as Tuple<Symbol, Symbol>;

            if (dataObject == null) return;

            switch (index)
            {
                // Column 1 is the "yes" buy button and buys Item2 of the tuple (the call). Column 7
                // is the "no" buy button and buys Item1 (the put): the table item stores the pair
                // with the put first and the call second.
                case 1: this.PlaceOrder(dataObject.Item2); break;
                case 7: this.PlaceOrder(dataObject.Item1); break;
                // The close buttons follow the same pairing: column 6 closes positions in Item2
                // (the call) and column 12 in Item1 (the put), both on the current account only.
                case 6: ClosePositions(dataObject.Item2, CurrentAccount); break;
                case 12: ClosePositions(dataObject.Item1, CurrentAccount); break;
            }
        }

        /// <summary>
        /// Buys one side with the panel quantity: it needs a market order type, a quantity within
        /// the symbol's lot limits, a passing validation and a Yes in the confirmation before the
        /// order is sent.
        /// </summary>
        private void PlaceOrder(Symbol symbol)
        {
            if (symbol == null) return;

            // With no market order type allowed for the symbol, nothing is placed and no message
            // is shown.
            OrderType orderType = symbol.GetAlowedOrderTypes(OrderTypeUsage.Order).FirstOrDefault(o => o.Behavior == OrderTypeBehavior.Market);

            if (orderType == null) return;

            if (this.orderQuantity < symbol.MinLot)
            {
                Application.Instance.Notifications.ShowError("Quantity is less than MinLot");
                return;
            }
            else if (this.orderQuantity > symbol.MaxLot)
            {
                Application.Instance.Notifications.ShowError("Quantity is greater than MaxLot");
                return;
            }
            else if (symbol.LotStep == 0 || ((decimal)this.orderQuantity % (decimal)symbol.LotStep) != 0)
            {
                Application.Instance.Notifications.ShowError($"Quantity has greater precision than the possible LotStep ({symbol.LotStep})");
                return;
            }

            // The current account is used when set, otherwise the symbol's default; the order is
            // always a buy with the first allowed time in force, tagged with the plugin name as
            // its source.
            PlaceOrderRequestParameters request = new PlaceOrderRequestParameters
            {
                Account = this.CurrentAccount ?? symbol.GetDefaultAccount(),
                Symbol = symbol,
                OrderTypeId = orderType.Id,
                Quantity = this.orderQuantity,
                Side = Side.Buy,
                TimeInForce = orderType.AllowedTifs.First(),
                SendingSource = PluginInfo.Name
            };

            ValidateResult result = orderType.ValidateOrderRequestParameters(request);

            if (result.State == ValidateState.Fail)
            {
                Application.Instance.Notifications.ShowError(result.Reason);
                return;
            }

            string message = orderType?.GetConfirmMessage(request, new FormatSettings { DisplayQuantityInLots = Application.Instance.NeedDisplayQuantityInLots(symbol.SymbolType) });

            Application.Instance.Notifications.ShowConfirmation(message,
                messageBoxResult =>
                {
                    if (messageBoxResult != MessageBoxResult.Yes) return;

                    // The order is sent on a background task so the confirmation callback returns
                    // without waiting for the request.
                    Task.Factory.StartNew(() => Core.Instance.PlaceOrder(request));
                },
                "ConfirmOrderPlacement");
        }

        /// <summary>
        /// Updates the status label and then calls BGisDirty on the toolbar renderer; before
        /// Initialize creates the label the call does nothing.
        /// </summary>
        private void SetProcessingText(string value)
        {
            if (processingTextToolbarItem == null) return;

            processingTextToolbarItem.Text = value;
            toolBarRenderer.BGisDirty();
        }

        /// <summary>
        /// Collects the positions of the given symbol on the given account before asking, so the
        /// confirmation covers exactly those positions; with none, no dialog appears.
        /// </summary>
        private static void ClosePositions(Symbol symbol, Account account)
        {
            Position[] positions = Core.Instance.Positions.Where(p => p.Symbol == symbol).
                                                       Where(p => p.Account == account).
                                                       ToArray();

            if (!positions.Any()) return;

            Application.Instance.Notifications.ShowConfirmation($"Are you sure want to close all positions for {symbol}?",
                messageBoxResult =>
                {
                    // The task starts for any answer, and the Yes check is made inside it; on Yes
                    // each collected position is closed in full, one request per position.
                    Task.Factory.StartNew(() =>
                        {
                            if (messageBoxResult != MessageBoxResult.Yes) return;

                            foreach (Position position in positions)
                            {
                                Core.Instance.ClosePosition(new ClosePositionRequestParameters
                                {
                                    Position = position,
                                    CloseQuantity = position.Quantity,
                                    SendingSource = "Event trading"
                                });
                            }
                        });
                },
                "ConfirmOrderCancellation");
        }

        /// <summary>
        /// Passes drag data from the symbol picker on to the panel's own drag-and-drop.
        /// </summary>
        private void SymbolController_OnDoDragDrop(object[] obj)
        {
            this.DoDragDrop(obj);
        }

        /// <summary>
        /// Adds ICurrentSymbol to the types the base panel accepts by drag and drop, so symbol
        /// holders can be dropped here.
        /// </summary>
        protected override List<Type> DragDropSupportedTypes
        {
            get
            {
                List<Type> res = base.DragDropSupportedTypes;
                res.Add(typeof(ICurrentSymbol));
                return res;
            }
        }
    }
}
