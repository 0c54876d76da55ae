/*
 * Builds the trading context menu at the cursor price, manages reduce-only mode through key and
 * focus events, and embeds a time-and-sales panel, a power-trades panel and an order entry inside
 * this chart plugin's window. When the plugin reaches the Running state it requests each child
 * panel with an open-plugin command, unless a restore id for that panel is already stored. The
 * time-and-sales and power-trades callbacks store the panel, then on the window's thread parent it
 * to this plugin, give it a grid column, copy the symbol and settings, and wire events between the
 * panel and the chart renderers. Their visibility flags are kept in fields and applied when a
 * panel arrives, so they can be set before embedding finishes. Restore ids are remapped on GUID
 * replacement, and the embedded panels are listed ahead of the base panels when a template is
 * saved.
 */
#nullable disable
using ChartPanel.PowerTrades;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Hotkeys;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking;
using TradingPlatform.PresentationLayer.Plugins.Services.SymbolsMapping;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Other;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.VolumeAnalysis;
using TradingPlatform.PresentationLayer.Renderers.Chart.CrossTool;
using TradingPlatform.PresentationLayer.Renderers.Chart.VolumeAnalysisRenderers.PowerTrades;
using TradingPlatform.PresentationLayer.Renderers.LadderView;
using TradingPlatform.PresentationLayer.Renderers.Toolbar;

namespace ChartPanel
{
    public partial class ChartPanel : Plugin, IGetOrderParameters, IIndicatorSupportedPlugin, IAggregationSupportedPlugin, IDrawingToolSupportedPlugin, 
        ISymbolsMappingDependency, ILinkable, ILinkingArgumentProvider, ILinkingArgumentHandler, ISupportGlobalRefreshAndReloadHistory
    {
        #region Overrides of Plugin

        /// <summary>
        /// Tries creates the trading context menu items with side variants and returns whether there are any items created
        /// </summary>
        /// <param name="items">List of context menu items, can be empty</param>
        /// <returns>TRUE if there are any context menu items created</returns>
        private bool TryCreateTradingContextMenuItems(out List<NativeMenuItem> items)
        {
            // Assigned first so the out list exists, empty, on every early return of false.
            items = new List<NativeMenuItem>();
            if (CurrentSymbol == null || CurrentAccount == null)
            {
                return false;
            }

            // The cursor's Y position is converted to a price and rounded to the symbol's tick
            // size; this one price serves as the limit price and as the stop trigger.
            double price = CurrentSymbol.RoundPriceToTickSize(this.chart.MainWindow.PointsConverter.GetDataY(chart.CursorPosition.Y));
            List<OrderType> alowedOrderTypes = CurrentSymbol?.GetAlowedOrderTypes(OrderTypeUsage.Order)?.ToList();
            // Comparing with true turns a null list of allowed types into false.
            bool hasLimitOrder = alowedOrderTypes?.Exists(ot => ot.Behavior == OrderTypeBehavior.Limit) == true;
            bool hasStopOrder = alowedOrderTypes?.Exists(ot => ot.Behavior == OrderTypeBehavior.Stop) == true;

            // Trading must be possible and both a limit and a stop type must be allowed, so past
            // this check both blocks below run.
            bool retVal = CheckCanTrade() && CurrentSymbol != null && alowedOrderTypes != null && hasLimitOrder && hasStopOrder;
            if (!retVal)
            {
                return retVal;
            }

            // Order type objects come from the symbol's connection; a missing connection or list
            // leaves orderType null in both blocks.
            var orderTypes = Core.Instance.Connections[CurrentSymbol.ConnectionId]?.BusinessObjects?.OrderTypes;

            if (hasLimitOrder)
            {
                // Takes the first Limit-behaviour type whose usage flags include Order.
                OrderType orderType = orderTypes?.FirstOrDefault(o => o.Behavior == OrderTypeBehavior.Limit && (o.Usage & OrderTypeUsage.Order) == OrderTypeUsage.Order);

                PlaceOrderRequestParameters orderRequestParameters = CurrentPlaceOrderParameters(orderType);
                // An item is added only when the returned parameters carry an order type.
                if (orderRequestParameters.OrderType != null)
                {
                    orderRequestParameters.Price = price;
                    string strQty = CurrentSymbol.FormatQuantity(orderRequestParameters.Quantity, Application.Instance.NeedDisplayQuantityInLots(CurrentSymbol.SymbolType));
                    string orderInfo = $"{orderRequestParameters.OrderTypeId} {strQty} @ {CurrentSymbol.FormatPrice(orderRequestParameters.Price)}";
                    // At or below the bid gives Buy and at or above the ask gives Sell; a price
                    // strictly between passes both tests, so the second assignment wins: bid 100,
                    // ask 101, price 100.5 ends as Sell. When neither test holds the side stays as
                    // returned by CurrentPlaceOrderParameters.
                    if ((!double.IsNaN(CurrentSymbol.Bid) && (price <= CurrentSymbol.Bid)) || (!double.IsNaN(CurrentSymbol.Ask) && (price < CurrentSymbol.Ask && price > CurrentSymbol.Bid)))
                    {
                        orderRequestParameters.Side = Side.Buy;
                    }
                    if ((!double.IsNaN(CurrentSymbol.Ask) && (price >= CurrentSymbol.Ask)) || (!double.IsNaN(CurrentSymbol.Bid) && (price < CurrentSymbol.Ask && price > CurrentSymbol.Bid)))
                    {
                        orderRequestParameters.Side = Side.Sell;
                    }
                    items.Add(new NativeMenuItem()
                    {
                        Text = $"{orderRequestParameters.Side} " + orderInfo,
                        Tag = orderRequestParameters,
                        Action = TradingContextMenuItemAction,
                    });
                }
            }
            if (hasStopOrder)
            {
                OrderType orderType = orderTypes?.FirstOrDefault(o => o.Behavior == OrderTypeBehavior.Stop && (o.Usage & OrderTypeUsage.Order) == OrderTypeUsage.Order);

                PlaceOrderRequestParameters orderRequestParameters = CurrentPlaceOrderParameters(orderType);
                if (orderRequestParameters.OrderType != null)
                {
                    // A stop order carries the cursor price as TriggerPrice, not Price.
                    orderRequestParameters.TriggerPrice = price;
                    string strQty = CurrentSymbol.FormatQuantity(orderRequestParameters.Quantity, Application.Instance.NeedDisplayQuantityInLots(CurrentSymbol.SymbolType));
                    string orderInfo = $"{orderRequestParameters.OrderTypeId} {strQty} @ {CurrentSymbol.FormatPrice(orderRequestParameters.TriggerPrice)}";
                    // The stop sides are the reverse of the limit sides: at or above the ask is
                    // Buy, at or below the bid is Sell; between them neither branch runs and the
                    // returned side is kept.
                    if (!double.IsNaN(CurrentSymbol.Ask) && price >= CurrentSymbol.Ask)
                    {
                        orderRequestParameters.Side = Side.Buy;
                    }
                    else if (!double.IsNaN(CurrentSymbol.Bid) && price <= CurrentSymbol.Bid)
                    {
                        orderRequestParameters.Side = Side.Sell;
                    }
                    // The item text starts with the side, and the parameters ride in Tag for
                    // TradingContextMenuItemAction.
                    items.Add(new NativeMenuItem()
                    {
                        Text = $"{orderRequestParameters.Side} " + orderInfo,
                        Tag = orderRequestParameters,
                        Action = TradingContextMenuItemAction,
                    });
                }
            }
            // True only when at least one of the two items was added.
            return items.Count > 0;
        }

        /// <summary>
        /// True only when global trading status is Allowed, a symbol is set, some connection is
        /// connected and PlaceOrder is allowed for the current symbol and account.
        /// </summary>
        private bool CheckCanTrade()
        {
            if (Core.Instance.TradingStatus == TradingStatus.Allowed && CurrentSymbol != null)
            {
                // Any connected connection passes this test, not only the symbol's own.
                if (Core.Instance.Connections.All.Any(c => c.State == ConnectionState.Connected))
                {
                    return TradingOperations.IsAllowed(TradingOperation.PlaceOrder, new TradingOperationParameters() { Symbol = CurrentSymbol, Account = CurrentAccount }).Status == TradingOperationStatus.Allowed;
                }
            }
            return false;
        }

        private void TradingContextMenuItemAction(NativeMenuItem item)
        {
            // Items whose Tag holds no order parameters are ignored.
            if (!(item.Tag is PlaceOrderRequestParameters orderRequestParameters))
                return;

            TryPlaceOrder(orderRequestParameters);
        }

        /// <summary>
        /// Reduce-only mode survives a key press only when both key and modifiers equal the
        /// reduce-only hotkey; any other press clears it.
        /// </summary>
        public override void OnKeyDown(NativeKeyEventArgs ev)
        {
            if (chart.ReduceOnlyMode && reduceOnlyHotkeyInfo != null)
            {
                if (reduceOnlyHotkeyInfo.Modifiers != ev.Modifiers ||
                        reduceOnlyHotkeyInfo.Key != ev.Key)
                {
                    chart.ReduceOnlyMode = false;
                }
            }
            // The chart receives the event after the reduce-only check, so it sees the mode
            // already updated.
            if (chart != null)
            {
                chart.ProcessKeyDown(ev);
            }
            base.OnKeyDown(ev);
        }

        public override void OnKeyUp(NativeKeyEventArgs ev)
        {
            // On release, a match of either the key or the modifiers clears reduce-only mode, so
            // letting go of the hotkey ends it.
            if (chart.ReduceOnlyMode && reduceOnlyHotkeyInfo != null)
            {
                if (reduceOnlyHotkeyInfo.Modifiers == ev.Modifiers ||
                        reduceOnlyHotkeyInfo.Key == ev.Key)
                {
                    chart.ReduceOnlyMode = false;
                }
            }
            if (chart != null)
            {
                chart.ProcessKeyUp(ev);
            }
            base.OnKeyUp(ev);
        }

        protected override void OnFocusChanged()
        {
            // Losing native focus clears reduce-only mode, so it does not stay on while the window
            // is inactive.
            if (!Window.FocusedNative && chart.ReduceOnlyMode)
            {
                chart.ReduceOnlyMode = false;
            }
            base.OnFocusChanged();
        }

        /// <summary>
        /// Shows volume analysis settings for active chart panel
        /// </summary>
        protected void ShowVASettings(string group = "View")
        {
            // The volume-analysis renderers set is passed as the customizable object, the marker
            // is ID plus "_va", and group picks the settings section, "View" by default.
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
            {
                Name = "SettingsScreenPlugin",
                Marker = ID + "_va",
                Owner = this,
                Parameters = new PluginParameters("ICUSTOMIZABLE", chart.VolumeAnalysisRenderersSet)
                .Add(PluginParameters.TITLE, loc._("Volume Analysis settings"))
                .Add(PluginParameters.PARAMETER, group)
            });
        }

        #endregion

        #region Time and sales panel

        /// <summary>
        /// The setter stores the flag, sets the bar selector renderer's visibility, shows or hides
        /// the panel, resets it when shown, and always updates the layout, even with no panel yet.
        /// </summary>
        private bool TimeSalesVisible
        {
            get => timeSalesVisible;
            set
            {
                timeSalesVisible = value;
                chart.barSelectorRenderer.Visible = TimeSalesVisible;
                if (TimeSalesPanel != null)
                {
                    TimeSalesPanel.Window.Layout.Visible = timeSalesVisible;
                    if (value)
                    {
                        // A reset runs only when the panel exists and is being shown, since
                        // ResetTimeAndSales dereferences TimeSalesPanel.
                        ResetTimeAndSales();
                    }
                }
                UpdateLayout(true);
            }
        }
        /// <summary>
        /// Gets or sets plugin time and sales panel
        /// </summary>
        private IPlugin TimeSalesPanel { get; set; }
        /// <summary>
        /// Gets or sets plugin time and sales panel id for restore
        /// </summary>
        private string TimeSalesRestoreId { get; set; }
        /// <summary>
        /// Expects a non-null TimeSalesPanel; turns the chart's bar selector on through a command,
        /// then notifies the panel of the visibility change.
        /// </summary>
        private void ResetTimeAndSales()
        {
            chart.CommandProcessor.ExecuteCommand(new ShowBarSelectorChartCommand(chart, true));
            TimeSalesPanel.RizeEvent(PluginExternalCommand.ExternalVisibleChanged);
        }

        protected override void OnPluginStateChanged()
        {
            base.OnPluginStateChanged();
            // Only the Running state triggers creation of the three embedded panels.
            if (PluginState == PluginState.Running)
            {
                CreateTimeSalesTimeSalesPanel();
                CreatePowerTradesPanel();
                CreateOe();
            }
        }

        private void CreateTimeSalesTimeSalesPanel()
        {
            // Skipped when a restore id is stored.
            if (string.IsNullOrEmpty(TimeSalesRestoreId))
            {
                CreatePluginInitialInfo initialInfo = new CreatePluginInitialInfo()
                {
                    Bounds = new Rectangle(100, -3000, 165, 200),
                };
                // The new panel receives the chart and its formatted value provider, and
                // EmbedTimeSales is called back with the created plugin.
                Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
                {
                    Name = "TimeAndSalesEmbeddedPanel",
                    CreatePluginInitialInfo = initialInfo,
                    CommandCallback = EmbedTimeSales,
                    Parameters = new PluginParameters()
                    .Add(PluginParameters.PARAMETER, chart)
                    .Add("FormattedValueProvider", chart.FormattedValueProvider)
                });
            }
        }

        private void EmbedTimeSales(IPlugin timeSales)
        {
            // A null result is logged and TimeSalesPanel is left unset.
            if (timeSales == null)
            {
                Core.Instance.Loggers.Log("Fail to assign OE to " + Title, LoggingLevel.Error);
                return;
            }
            try
            {
                // The property is set before the marshalled block runs, so code that checks
                // TimeSalesPanel for null can see it before parenting and layout are done.
                TimeSalesPanel = timeSales;
                // Parenting and layout run on the window's thread; an exception that reaches this
                // try is logged, not rethrown.
                Window.Invoke(new System.Action(() =>
                {
                    Application.Instance.SendCommand(new ApplicationCommandSetParent()
                    {
                        Plugin = TimeSalesPanel,
                        Parent = this,
                    });
                    // Column 4 is the last of the five columns built by ReinitializeGridStructure.
                    TimeSalesPanel.Window.Layout.Column = 4;
                    TimeSalesPanel.Window.Layout.Visible = TimeSalesVisible;
                    // The panel's AllowBarSelectionChanged event toggles the chart's bar selector,
                    // with its first argument converted to bool.
                    TimeSalesPanel.SubscribeEvent(PluginDependencyEvent.AllowBarSelectionChanged, (plugin, args) =>
                    chart.CommandProcessor.ExecuteCommand(new ShowBarSelectorChartCommand(chart, Convert.ToBoolean(args[0]))));
                    ((Plugin)TimeSalesPanel).HeaderVisible = false;
                    ((Plugin)TimeSalesPanel).BorderVisible = false;
                    ((Plugin)TimeSalesPanel).CurrentSymbol = CurrentSymbol;
                    ResetTimeAndSales();

                    // The layout update comes after every property is set, so it sees the finished
                    // panel.
                    OnLayoutUpdated();
                }));
            }
            catch (Exception e)
            {
                Core.Instance.Loggers.Log(e);
            }
        }

        /// <summary>
        /// Each of the three restore ids is replaced only when it is non-empty and found in the
        /// map; otherwise it keeps its value.
        /// </summary>
        public override void ReplaceGUID(Dictionary<string, string> guidMaps)
        {
            base.ReplaceGUID(guidMaps);

            //time and sales
            if (!string.IsNullOrEmpty(TimeSalesRestoreId) && guidMaps.TryGetValue(TimeSalesRestoreId, out string newSettPanelRestoreId))
            {
                TimeSalesRestoreId = newSettPanelRestoreId;
            }

            //power trades
            if (!string.IsNullOrEmpty(PowerTradesRestoreId) && guidMaps.TryGetValue(PowerTradesRestoreId, out string newPowerTradesRestoreId))
            {
                PowerTradesRestoreId = newPowerTradesRestoreId;
            }

            //oe
            if (!string.IsNullOrEmpty(RestoreOeId) && guidMaps.TryGetValue(RestoreOeId, out string newId))
            {
                RestoreOeId = newId;
            }
        }

        /// <summary>
        /// The list holds the time-and-sales, power-trades and order entry panels that exist, in
        /// that order, then the base panels.
        /// </summary>
        public override List<IPlugin> GetPanelsForSaveTemplate()
        {
            List<IPlugin> res = new List<IPlugin>();
            if (TimeSalesPanel != null)
            {
                res.Add(TimeSalesPanel);
            }
            if (PowerTradesPanel != null)
            {
                res.Add(PowerTradesPanel);
            }
            if (oePlugin != null)
            {
                res.Add(oePlugin);
            }
            res.AddRange(base.GetPanelsForSaveTemplate());
            return res;
        }

        /// <summary>
        /// The selected bar's time range goes to the panel as LeftTime and RightTime; nothing
        /// happens without a panel.
        /// </summary>
        private void BarSelectorRenderer_SelectedBarChanged(DateTime arg1, DateTime arg2)
        {
            if (TimeSalesPanel == null)
            {
                return;
            }
            TimeSalesPanel.Populate(new PluginParameters().Add("LeftTime", arg1)
                .Add("RightTime", arg2));
        }

        /// <summary>
        /// Builds one row and five columns: the first and third widths are 100 times vKoef and
        /// vKoef2, the second and fourth use true with 100, and the fifth depends on
        /// embeddedPanels.
        /// </summary>
        void ReinitializeGridStructure(double vKoef = 7, double vKoef2 = 2, int embeddedPanels = 0)
        {
            // NaN or default factors fall back to 7 and 2.
            if (vKoef.IsNanOrDefault())
                vKoef = 7;
            if (vKoef2.IsNanOrDefault())
                vKoef2 = 2;
            // Any pair summing above 1, the defaults included, reverts to 7 and 2, giving widths
            // 700 and 200; only a pair with sum at most 1 is kept: 0.6 and 0.3 give 60 and 30.
            if (vKoef + vKoef2 > 1)
            {
                vKoef = 7;
                vKoef2 = 2;
            }
            int panelSize = 100;
            NativeGridDefinition nativeGridDefinitionContainer = new NativeGridDefinition()
            {
                Rows = new List<NativeGridItemDefinitionDefinition>()
                    {
                        new NativeGridItemDefinitionDefinition(false, 100),
                    },
            };
            var columns = new List<NativeGridItemDefinitionDefinition>()
                    {
                        new NativeGridItemDefinitionDefinition(false, (int)(panelSize * (vKoef))),
                        new NativeGridItemDefinitionDefinition(true, 100),
                        new NativeGridItemDefinitionDefinition(false, (int)(panelSize * vKoef2)),
                        new NativeGridItemDefinitionDefinition(true, 100),
                    };
            // More than one embedded panel makes the fifth column a fixed 100 built with false;
            // otherwise it is built with true like the second and fourth.
            if (embeddedPanels > 1)
            {
                columns.Add(new NativeGridItemDefinitionDefinition(false, panelSize));
            }
            else
            {
                columns.Add(new NativeGridItemDefinitionDefinition(true, 100));
            }
            nativeGridDefinitionContainer.Columns = columns;
            Window.ReinitializeGridStructure(nativeGridDefinitionContainer);
        }

        private void ClearTimeSales()
        {
            if (TimeSalesPanel == null)
            {
                return;
            }
            // Both bounds are set to DateTime.MaxValue, and the bar selector's selected index is
            // reset to -1.
            TimeSalesPanel.Populate(new PluginParameters().Add("LeftTime", DateTime.MaxValue)
                    .Add("RightTime", DateTime.MaxValue));
            if (chart.barSelectorRenderer != null)
            {
                chart.barSelectorRenderer.SelectedBarIdx = -1;
            }
        }

        #endregion

        #region Power trades


        /// <summary>
        /// Gets or sets plugin power trades panel id for restore
        /// </summary>
        private string PowerTradesRestoreId { get; set; }
        private IPlugin PowerTradesPanel { get; set; }
        /// <summary>
        /// The flag is stored even with no panel; EmbedPowerTrades applies the stored value when
        /// the panel arrives.
        /// </summary>
        public bool PowerTradesPanelVisible
        {
            get => powerTradesPanelVisible;
            set
            {
                powerTradesPanelVisible = value;
                if (PowerTradesPanel != null)
                {
                    // Visibility change and layout update are marshalled to the window's thread.
                    Window.Invoke(new System.Action(() =>
                    {
                        ChangePowerTradesPanelVisibility(value);
                        OnLayoutUpdated();
                    }));
                }
            }
        }

        private void CreatePowerTradesPanel()
        {
            // Skipped when a restore id is stored, like the time-and-sales panel.
            if (string.IsNullOrEmpty(PowerTradesRestoreId))
            {
                CreatePluginInitialInfo initialInfo = new CreatePluginInitialInfo()
                {
                    Bounds = new Rectangle(100, -3000, 165, 200),
                };
                Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
                {
                    Name = "PowerTradesTablePanel",
                    CreatePluginInitialInfo = initialInfo,
                    CommandCallback = EmbedPowerTrades,
                    Parameters = new PluginParameters()
                        .Add(PluginParameters.PARAMETER, chart)
                });
            }
        }

        private void EmbedPowerTrades(IPlugin PowerTrades)
        {
            // A null result is logged and PowerTradesPanel is left unset.
            if (PowerTrades == null)
            {
                Core.Instance.Loggers.Log("Fail to assign PowerTradesPanel to " + Title, LoggingLevel.Error);
                return;
            }
            try
            {
                PowerTradesPanel = PowerTrades;
                Window.Invoke(new System.Action(() =>
                {
                    Application.Instance.SendCommand(new ApplicationCommandSetParent()
                    {
                        Plugin = PowerTradesPanel,
                        Parent = this,
                    });
                    // Column 2 is the third column, whose width comes from vKoef2 in
                    // ReinitializeGridStructure.
                    PowerTradesPanel.Window.Layout.Column = 2;
                    ChangePowerTradesPanelVisibility(PowerTradesPanelVisible);
                    // When the panel implements IPowerTradesPlugin, the chart's settings manager
                    // serves as both its power-trades and its market-depth settings.
                    if (PowerTradesPanel is IPowerTradesPlugin plugin)
                    {
                        plugin.PowerTradesSettings = chart.PowerTradesSettingsManager;
                        plugin.MarketDepthSettings = chart.PowerTradesSettingsManager;
                        plugin.FormattedValueProvider = chart.FormattedValueProvider;

                    }
                    ((Plugin)PowerTradesPanel).CurrentSymbol = CurrentSymbol;
                    // The panel takes the stored powerTradesSettings, then the chart's current
                    // time zone.
                    PowerTradesPanel.Settings = powerTradesSettings;
                    UpdatePowerTradesTimeZone();
                    PowerTradesPanel.SubscribeEvent(PluginDependencyEvent.OnRowSelected, (plugin, args) =>
                    {
                        // A selected row arrives as a start time and a count; nothing happens
                        // unless both types match and the count is positive.
                        if (args.Count() > 0)
                        {
                            if (args[0] is DateTime start && args[1] is int count)
                            {
                                if (count > 0)
                                {
                                    if (start != default)
                                    {
                                        // A non-default start is turned into a bar index, which
                                        // plus half of chart.MainWindow.im goes to CheckAndSeti1.
                                        double index = chart.MainWindow.CoordinatesConverter.GetBarIndex(start);
                                        chart.CheckAndSeti1(index + chart.MainWindow.im / 2);
                                    }
                                    // The area is highlighted for any positive count, even when
                                    // start is the default time.
                                    chart.PowerTradesRenderer.HighlightArea(start, count);
                                }
                            }
                        }
                    });
                    ((Plugin)PowerTradesPanel).HeaderVisible = false;
                    ((Plugin)PowerTradesPanel).BorderVisible = false;

                    OnLayoutUpdated();
                }));
            }
            catch (Exception e)
            {
                Core.Instance.Loggers.Log(e);
            }
        }
        /// <summary>
        /// Expects a non-null PowerTradesPanel; sets its layout visibility and raises
        /// OnVisibilityChanged with the same flag.
        /// </summary>
        private void ChangePowerTradesPanelVisibility(bool powerTradesPanelVisible)
        {
            PowerTradesPanel.Window.Layout.Visible = powerTradesPanelVisible;
            PowerTradesPanel.RizeEvent(PluginDependencyEvent.OnVisibilityChanged, powerTradesPanelVisible);
        }

        private void PowerTradesRenderer_OnNewAreaAdded(PowerTradesArea area)
        {
            // New areas reach the panel whether or not it is visible.
            if (PowerTradesPanel != null)
            {
                PowerTradesPanel.RizeEvent(PluginDependencyEvent.VolumeAreaAdded, area);
            }
        }

        private void PowerTradesRenderer_OnAreaSelected(DateTime dt)
        {
            // A selected area goes to the panel only while it is visible.
            if (PowerTradesPanelVisible && PowerTradesPanel != null)
            {
                PowerTradesPanel.RizeEvent(PluginDependencyEvent.VolumeAreaSelected, dt);
            }
        }

        private void PowerTradesRenderer_OnClearAll(int indexOfSet)
        {
            // The renderer's set index is passed on to the panel's OnClear event.
            ClearPowerTradesPanel(indexOfSet);
        }

        private void ClearPowerTradesPanel(int indexOfSet)
        {
            if (PowerTradesPanel != null)
            {
                PowerTradesPanel.RizeEvent(PluginDependencyEvent.OnClear, indexOfSet);
            }
        }

        /// <summary>
        /// The cast means the power-trades panel must implement IEmbeddedChartPlugin to take the
        /// chart's time zone.
        /// </summary>
        private void UpdatePowerTradesTimeZone()
        {
            if (PowerTradesPanel != null)
            {
                ((IEmbeddedChartPlugin)PowerTradesPanel).TimeZone = chart.CurrentTimeZone;
            }
        }

        #endregion

        /// <summary>
        /// Compares the chart model's time zone with the last seen one and raises OnTimeZoneChanged
        /// when it differs.
        /// </summary>
        private void CheckTimeZone()
        {
            if (chart == null)
            {
                return;
            }
            // The first call only records a baseline.
            if (previousTimeZone == null)
            {
                previousTimeZone = chart.Model.CurrentTimeZone;
            }

            // Without a main series and its cash item the comparison is skipped and the stored
            // zone stays as it was.
            if (chart.MainCashItemSeries == null || chart.MainCashItemSeries.CashItem == null)
            {
                return;
            }

            if (previousTimeZone != chart.Model.CurrentTimeZone)
            {
                // previousTimeZone is updated after the handler, so an override still sees the old
                // zone there.
                OnTimeZoneChanged();
                previousTimeZone = chart.Model.CurrentTimeZone;
            }
        }

        protected virtual void OnTimeZoneChanged()
        {
            // Refreshes the chart with false as the refresh argument.
            chart.RefreshChart(false);
        }

        #region OE

        /// <summary>
        /// Gets or sets OE visibility
        /// </summary>
        private bool IsOeVisible => showQuickTradingToolbarButton.Checked;

        protected internal bool ShowOe
        {
            get => showOe;
            set
            {
                // The setter stores the flag and then applies it through SetOeVisibility.
                showOe = value;
                SetOeVisibility(showOe);
            }
        }

        protected void SetOeVisibility(bool visibility)
        {
            // The toolbar button is set first because IsOeVisible reads its Checked state.
            showQuickTradingToolbarButton.Checked = visibility;
            UpdateOeVisibility();
            // Asks the top toolbar renderer, when present, to redraw its background.
            topToolBarRenderer?.BGisDirty();
        }

        private void UpdateOeVisibility()
        {
            if (oePlugin != null)
            {
                // The order entry's visibility and a layout update without the true flag run on
                // the window's thread; nothing happens before oePlugin exists.
                Window.Invoke(new System.Action(() =>
                {
                    oePlugin.Window.Layout.Visible = IsOeVisible;
                    UpdateLayout(false);
                }));
            }
        }

        /// <summary>
        /// Falls back to 113 when there is no order entry or it returns no width, which is the case
        /// when CreateOe sizes a new one.
        /// </summary>
        private int OeWidth => (int?)oePlugin?.GetSharedPropertyValue(SHARED_WIDTH_PROP_NAME) ?? 113;

        /// <summary>
        /// OE quantity
        /// </summary>
        protected double OeQuantity
        {
            // The getter reads the live value from the order entry, and the setter skips only
            // when both the last value it set and the live value already match.
            get => (double?)oePlugin?.GetSharedPropertyValue(SHARED_QUANTITY_PROP_NAME) ?? 0.0;
            set
            {
                if (oeQuantity == value && OeQuantity == value)
                    return;
                oeQuantity = value;
                oePlugin?.SetSharedPropertyValue(SHARED_QUANTITY_PROP_NAME, value);
            }
        }

        /// <summary>
        /// OE id for restore
        /// </summary>
        private string RestoreOeId { get; set; }

        private void CreateOe()
        {
            // Skipped when a restore id is stored.
            if (!string.IsNullOrEmpty(RestoreOeId))
            {
                return;
            }

            CreatePluginInitialInfo initialInfo = new CreatePluginInitialInfo()
            {
                Bounds = new Rectangle(100, -3000, OeWidth, 200),
            };
            // EmbedOe receives the created order entry.
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
            {
                Name = "EmbeddedOrderEntry",
                CreatePluginInitialInfo = initialInfo,
                CommandCallback = EmbedOe
            });
        }

        #endregion
    }
}
