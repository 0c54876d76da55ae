/*
 * Fills a chart panel from plugin parameters and keeps its toolbar combos, title, linked panels
 * and grid layout in step with the chart model. Populate runs with undo/redo off and refresh
 * suspended. It applies aggregation, a start date, a deferred indicator and duplicated order
 * parameters, then fills the range and style combos before one refresh. Model_ModelItemChanged
 * routes model notifications to the controller-update, clearing and linking helpers.
 * GetConnectionStateDependency gathers connection ids from the current and overlay symbols and
 * their history symbols. UpdateLayout places the chart, order entry window, side panels and
 * splitters on a five-column grid according to the visibility flags.
 */
#nullable disable
namespace ChartPanel
{
    using global::ChartPanel;
    using global::ChartPanel.Export;
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Threading.Tasks;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Utils;
    using TradingPlatform.PresentationLayer;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.MVC.Model;
    using TradingPlatform.PresentationLayer.Plugins.Services.Linking;
    using TradingPlatform.PresentationLayer.Renderers.Chart;
    using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General;
    using TradingPlatform.PresentationLayer.Renderers.LadderView;
    using TradingPlatform.PresentationLayer.Renderers.Toolbar;

    public partial class ChartPanel : Plugin, IGetOrderParameters, IIndicatorSupportedPlugin, IAggregationSupportedPlugin, IDrawingToolSupportedPlugin, TradingPlatform.PresentationLayer.Plugins.Services.SymbolsMapping.ISymbolsMappingDependency, ILinkable, ILinkingArgumentProvider, ILinkingArgumentHandler, ISupportGlobalRefreshAndReloadHistory
    {
        /// <summary>
        /// Collects connection ids from every overlay symbol plus the current symbol, and from each
        /// one's mapped history symbol for the current aggregation period, then merges in the base
        /// ids. With none found the base dependency is returned unchanged; otherwise duplicates are
        /// dropped and the result detaches from all listed connections. Example: overlay and
        /// current symbol on connection A with history mapped to B gives {A, B} after Distinct.
        /// </summary>
        public override ConnectionDependency GetConnectionStateDependency()
        {
            var dependentConnectionsIds = new List<string>();

            List<Symbol> symbols = chart.Overlays.Where(o => o.Symbol != null).Select(o => o.Symbol).ToList();
            if (CurrentSymbol != null)
                symbols.Add(CurrentSymbol);

            foreach (Symbol symbol in symbols)
            {
                dependentConnectionsIds.AddRange(symbol.GetConnectionStateDependency().DependentConnectionsIds);
                // A symbol with no mapped history symbol contributes only its own ids.
                if (!Core.Instance.SymbolsMapping.TryGetHistorySymbol(symbol, CurrentHistoryAggregation.GetPeriod, out Symbol historySymbol))
                    continue;
                dependentConnectionsIds.AddRange(historySymbol.GetConnectionStateDependency().DependentConnectionsIds);
            }

            ConnectionDependency base_dependency = base.GetConnectionStateDependency();
            if (dependentConnectionsIds.Count == 0)
                return base_dependency;
            // Base ids may be null, so they are merged only when present.
            if (base_dependency.DependentConnectionsIds != null)
                dependentConnectionsIds.AddRange(base_dependency.DependentConnectionsIds);

            return new()
            {
                Behavior = ConnectionDependencyBehavior.DetachFromAll,
                DependentConnectionsIds = dependentConnectionsIds.Distinct().ToArray()
            };
        }

        /// <summary>
        /// Order matters here: the symbol controller and base populate run before parameters are
        /// read, overlays populate before the toolbar values are derived, and indicators passed in
        /// AddIndicators are added only after the refresh. Any exception is logged and swallowed,
        /// and the finally block turns undo/redo back on and releases refresh either way.
        /// </summary>
        public override void Populate(PluginParameters args = null)
        {
            try
            {
                // Kept off for the whole population and turned back on only in the finally block.
                chart.CommandProcessor.IsUndoRedoAllowed = false;
                // Refreshing is suspended until overlays, toolbar values and title are set, then
                // released before RefreshChart so the chart redraws once with the final state. If
                // an exception is thrown earlier, the finally block resets this flag.
                chart.Controller.SuspendRefreshChart = true;
                symbolController?.Populate();
                base.Populate(args);

                chart.windowsContainer.LayoutWindows();

                // Applied only when the parameter is a HistoryAggregation; a missing key or
                // another type leaves the model's aggregation unchanged.
                HistoryAggregation ha = args?.GetParam("Aggregation") as HistoryAggregation;
                if (ha != null)
                {
                    chart.Model.Aggregation = ha;
                }

                {
                    // Picks the first allowed range, in enumeration order, whose From is set and
                    // not later than the requested date. Example: ranges starting 7 and 30 days
                    // back with From 10 days back skip the 7-day entry and select the 30-day one.
                    // With no match the range stays as it was.
                    if (args?.GetParam("From") is DateTime from)
                    {
                        foreach (DateTimeRange range in chart.Model.GetAllowedRanges().Values)
                        {
                            if (range.From == default || range.From > from)
                                continue;

                            chart.Model.SetRange(range);
                            break;
                        }
                    }
                }
                {
                    if (args?.GetParam("IndicatorKey") is string indicatorKey &&
                        !string.IsNullOrEmpty(indicatorKey))
                    {
                        // Matches on a substring of the key's string form, so the first indicator
                        // whose key contains the text wins; no match adds nothing.
                        var indicatorInfo = Core.Instance.Indicators.All.FirstOrDefault(x =>
                            x.Key.ToString().Contains(indicatorKey));

                        if (indicatorInfo != null)
                        {
                            Action handler = null;
                            // The handler is declared before it is assigned so the lambda can
                            // unsubscribe itself. It runs when chart loading finishes, and a
                            // background task adds the indicator after a half-second pause.
                            handler = () =>
                            {
                                Task.Factory.StartNew(() =>
                                {
                                    try
                                    {
                                        System.Threading.Thread.Sleep(500);

                                        var ind = chart.AddIndicator(indicatorInfo);

                                        // Enable DebugMode
                                        var field = typeof(Indicator).GetField("debugMode",
                                            System.Reflection.BindingFlags.Instance |
                                            System.Reflection.BindingFlags.NonPublic |
                                            System.Reflection.BindingFlags.Public);

                                        // If Indicator has no field with that name, field is null
                                        // and nothing is set.
                                        field?.SetValue(ind, true);
                                    }
                                    catch (Exception ex)
                                    {
                                        Core.Instance.Loggers.Log(ex);
                                    }
                                    finally
                                    {
                                        // Removes the handler after the attempt, whether adding
                                        // succeeded or threw, so later AllLoadingFinished events
                                        // do not start it again.
                                        if (handler != null)
                                            chart.AllLoadingFinished -= handler;
                                    }
                                });
                            };
                            chart.AllLoadingFinished += handler;
                        }
                    }
                }

                // Only the key's presence is checked; the whole parameter set is kept, not just
                // this value.
                if (args?.ContainsKey("DUPLICATE_PARAMETER") == true) //Orders are going to be copied
                {
                    this.embeddedOeParameters = args;
                }

                foreach (var ov in chart.Overlays)
                    ov.Populate();

                UpdateTFControllerValue();
                PopulateRange();
                PopulateStyle();

                // Released before UpdateTitle and RefreshChart so the single refresh below draws
                // the populated state.
                chart.Controller.SuspendRefreshChart = false;
                this.UpdateTitle();
                UpdateTradingStatus(Core.Instance.TradingStatus);
                RefreshChart();

                // Each entry pairs an IndicatorInfo with its settings list and is added after the
                // chart has been refreshed.
                if (args?.GetParam("AddIndicators") is IDictionary<IndicatorInfo, IList<SettingItem>> indicators)
                {
                    foreach (var indicator in indicators)
                    {
                        chart.AddIndicator(indicator.Key, false, indicator.Value);
                    }
                }

                chart.CheckIndicatorsAvailability();
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
            finally
            {
                chart.CommandProcessor.IsUndoRedoAllowed = true;
                chart.Controller.SuspendRefreshChart = false;
            }
        }
        /// <summary>
        /// Export is gated by the "Allow export" rule for the current symbol. Any status other than
        /// OK shows an error and stops before the exporter is touched. Otherwise the exporter is
        /// refreshed and handed to the ExporterScreen plugin as its PARAMETER, with this panel as
        /// owner. Exceptions are logged under Chart.ExportData.
        /// </summary>
        protected override void ExportData()
        {
            try
            {
                RuleCheckResult action = Core.Instance.RulesManager.IsAllowed("Allow export", CurrentSymbol);
                if (action.Status != TradingOperationStatus.OK)
                {
                    Application.Instance.Notifications.ShowError("Data from current connection can not be exported");
                    return;
                }

                chartDataExporter.Populate();
                Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
                {
                    Name = "ExporterScreen",
                    Owner = this,
                    Parameters = new PluginParameters().Add("PARAMETER", this.chartDataExporter)
                });
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex, "Chart.ExportData");
            }
        }

        /// <summary>
        /// Rebuilds the range combo from the model's allowed ranges, labelled by their keys. The
        /// selection is the last item whose range equals the model's current range, since a later
        /// match overwrites an earlier one. When none match it is the first item, or null when the
        /// list is empty.
        /// </summary>
        private void PopulateRange()
        {
            if (rangeController == null)
                return;

            rangeController.Items.Clear();
            TradingPlatform.PresentationLayer.Plugins.ViewControllers.ComboItem lastRangeMatch = null;
            List<TradingPlatform.PresentationLayer.Plugins.ViewControllers.ComboItem> items = new();
            foreach (var range in chart.Model.GetAllowedRanges())
            {
                TradingPlatform.PresentationLayer.Plugins.ViewControllers.ComboItem item = new(range.Key, range.Value);
                items.Add(item);
                if (range.Value == chart.Model.Range)
                    lastRangeMatch = item;
            }

            rangeController.Items = items;
            rangeController.SelectedItem = lastRangeMatch ?? items.FirstOrDefault();
        }

        /// <summary>
        /// Rebuilds the style combo from the model's allowed chart styles, labelling each by its
        /// description, then selects the current style and localizes the labels. A null style list
        /// yields an empty combo.
        /// </summary>
        private void PopulateStyle()
        {
            if (tfController == null)
                return;
            else
                styleController.Items.Clear();

            List<TradingPlatform.PresentationLayer.Plugins.ViewControllers.ComboItem> list = new();
             var allowedStyles = chart.Model.GetAllowedStyles();
            if (allowedStyles != null)
                foreach (var style in allowedStyles)
                    list.Add(new TradingPlatform.PresentationLayer.Plugins.ViewControllers.ComboItem(style.GetDescription(), style));

            styleController.Items = list;
            UpdateStyleControllerValue();
            styleController.Localize(PluginInfo.FolderName);

            // Enabled only with two or more styles; zero or one leaves the combo disabled.
            styleController.Enabled = styleController.Items == null || styleController.Items.Count <= 1 ? false : true;
        }

        /// <summary>
        /// Dispatches model change notifications. Aggregation and range changes clear Time &amp;
        /// Sales and power trades data and publish the new value to linked panels through their
        /// linking scopes. Symbol changes also retarget the latency observer. Data, percent and
        /// style changes only refresh, and the watermark, background, screenshot and hide-data
        /// items are listed explicitly so they do nothing.
        /// </summary>
        protected virtual void Model_ModelItemChanged(MvcModelItemBase<ModelDataType> item)
        {
            switch (item.ItemType)
            {
                case ModelDataType.Aggregation: // Adjustment in the file; the model raises Aggregation
                    UpdateTFControllerValue();
                    UpdateTitle();
                    ClearTimeSales();
                    ClearPowerTradesPanel(-1);
                    {
                        var scope = new HistoryAggregationLinkingScope();
                        this.PublishLinking(scope, CurrentHistoryAggregation);
                    }
                    break;
                case ModelDataType.ChartDrawingType:
                    PopulateStyle();
                    break;
                case ModelDataType.Symbol: // SymbolDuplicate in the file; the model raises Symbol
                    UpdateTitle();
                    ClearTimeSales();
                    ClearPowerTradesPanel(-1);

                    if (dataLatencyObserver != null)
                        dataLatencyObserver.CurrentSymbol = chart.Model.Symbol;
                    break;
                case ModelDataType.SymbolShift:
                    UpdateTitle();
                    break;
                case ModelDataType.Range:
                    UpdateRangeControllerValue();
                    ClearTimeSales();
                    ClearPowerTradesPanel(-1);
                    {
                        var scope = new HistoryRangeLinkingScope();
                        this.PublishLinking(scope, chart.Model.Range);
                    }
                    break;
                case ModelDataType.TimeZone:
                    UpdatePowerTradesTimeZone();
                    CheckTimeZone();
                    break;
                case ModelDataType.Data:
                    RefreshChart();
                    break;
                case ModelDataType.Percent:
                case ModelDataType.Style:
                    RefreshChart();
                    break;
                case ModelDataType.WatermarkCanvas:
                case ModelDataType.WatermarkInScreenshot:
                case ModelDataType.Background:
                case ModelDataType.ScreenshotConfig:
                case ModelDataType.HideDataWhenRefreshChart:
                    break;
            }
        }

        /// <summary>
        /// Selects the combo item whose value equals the model's current range, or null when none
        /// does, then marks the toolbar background for repaint. It returns early when the model is
        /// missing or the combo has no items.
        /// </summary>
        private void UpdateRangeControllerValue()
        {
            if (this.chart?.Model is null || this.rangeController?.Items is null || !rangeController.Items.Any())
                return;

            this.rangeController.SelectedItem = rangeController.Items.FirstOrDefault(i => i.Value.Equals(chart.Model.Range));
            topToolBarRenderer.BGisDirty();
        }

        private void UpdateTFControllerValue()
        {
            if (this.tfController == null)
                return;

            // With no aggregation set, the text keeps its previous value.
            if (CurrentHistoryAggregation != null)
                this.tfController.Text = CurrentHistoryAggregation.ToString();
        }

        private void UpdateStyleControllerValue()
        {
            if (this.chart == null || this.chart.Model == null || this.styleController == null || this.styleController.Items == null)
                return;

            // The cast relies on every item value being a ChartDrawingType, as PopulateStyle
            // builds them; no match leaves the selection null.
            this.styleController.SelectedItem = this.styleController.Items.FirstOrDefault(x => (ChartDrawingType)x.Value == this.chart.Model.ChartDrawingType);
        }

        /// <summary>
        /// Does nothing until a symbol is set; otherwise the symbol is assigned to the model before
        /// the chart refresh.
        /// </summary>
        private void RefreshChart()
        {
            if (this.symbol == null)
                return;

            this.chart.Model.Symbol = symbol;
            this.chart.RefreshChart(false);
        }

        protected virtual void SelectHistoryRange()
        {
            // Skips when nothing is selected or the selected value is not a DateTimeRange. The
            // change goes through the command processor rather than being set on the model
            // directly.
            if (rangeController?.SelectedItem?.Value is not DateTimeRange range)
                return;

            this.chart.CommandProcessor.ExecuteCommand(new SetRangeChartCommand(chart, null, range));
        }

        /// <summary>
        /// Saves the current symbol's settings into the cache before the chart goes away. Handlers
        /// are detached from the chart, the order entry plugin, the latency observer and Core, and
        /// the owned parts are disposed before the base.
        /// </summary>
        public override void Dispose()
        {
            if (CurrentSymbol != null)
                SettingsForSymbolCacheActive[CurrentSymbol] = SettingsForSymbol;

            if (chart != null)
                chart.ClipboardTextReady -= Chart_OnClipboardTextReady;
            chart?.Dispose();
            oePlugin?.UnSubscribeEvent("SelectedSymbolChanged", this.OnOESymbolChanged);
            oePlugin?.UnSubscribeEvent("SelectedAccountChanged", this.OnOEAccountChanged);
            oePlugin?.UnSubscribeEvent("OrderParametersChanged", this.OnOEOrderParametersChanged);
            this.sidebarManager?.Dispose();
            this.VolumeAnalisisBar?.Dispose();
            this.topToolBarRenderer?.Dispose();
            if (this.dataLatencyObserver != null)
            {
                this.dataLatencyObserver.OnStateChanged -= DataLatencyObserver_OnStateChanged;
                this.dataLatencyObserver.Dispose();
            }
            Core.Instance.OnTradingStatusChanged -= Instance_TradingLockedStatusChanged;
            Core.Instance.CustomAccountPropertiesProvider.ParametersChanged -= Instance_AccountLockedStatusChanged;
            base.Dispose();
        }

        protected override void OnLayoutUpdated()
        {
            this.UpdateLayout();
        }

        /// <summary>
        /// Lays panels out on a five-column grid with the chart in column 0. When both side panels
        /// show, power trades goes in column 2 and Time &amp; Sales in column 4; otherwise
        /// whichever one shows takes column 2 and spans to the end. Each visible side panel counts
        /// one column, which decides how many splitters appear.
        /// </summary>
        protected void UpdateLayout(bool fullUpdate = true)
        {
            base.OnLayoutUpdated();

            int columns = 0; // count of splitters
            bool captionVisible = this.VolumeAnalisisBar?.Visible ?? false;

            // 30 matches the toolbar height set below; the bottom offset reserves the same height
            // for the volume analysis caption bar when it is visible.
            int verticalOffsetMiddle = ShowToolBar ? 30 : 0;
            int verticalOffsetBottom = captionVisible ? 30 : 0;

            if (base.CaptionRenderer != null)
                base.CaptionRenderer.Layout.ColumnSpan = 5;

            if (PowerTradesPanelVisible && PowerTradesPanel != null)
            {
                PowerTradesPanel.Window.Layout.Column = 2;
                // With Time & Sales visible, power trades spans one column; otherwise it spans 5 -
                // 2 = 3 columns to the grid's end.
                PowerTradesPanel.Window.Layout.ColumnSpan = TimeSalesVisible ? 1 : 5 - PowerTradesPanel.Window.Layout.Column;
                // One unit is added to the top offset always, and to the bottom offset only when
                // the caption bar is visible.
                int bottomOffset = captionVisible ? verticalOffsetBottom + 1 : verticalOffsetBottom;
                PowerTradesPanel.Window.Layout.Margin = NonClientMargin.Add(0, verticalOffsetMiddle + 1, 0, bottomOffset);
                columns++;
            }

            if (TimeSalesVisible && TimeSalesPanel != null)
            {
                if (PowerTradesPanelVisible)
                {
                    TimeSalesPanel.Window.Layout.Column = 4;
                }
                else
                {
                    TimeSalesPanel.Window.Layout.Column = 2;
                }

                // Example: column 4 gives span 1; column 2 gives span 3.
                TimeSalesPanel.Window.Layout.ColumnSpan = 5 - TimeSalesPanel.Window.Layout.Column;
                int bottomOffset = captionVisible ? verticalOffsetBottom + 1 : verticalOffsetBottom;
                TimeSalesPanel.Window.Layout.Margin = NonClientMargin.Add(0, verticalOffsetMiddle + 1, 0, bottomOffset);
                columns++;
            }

            if (fullUpdate)
            {
                // Restored splitter values are used only when both are present; otherwise 7 and 2
                // are passed as defaults, together with the visible side panel count.
                if (this.restoredVkoefSplitter1.HasValue && this.restoredVkoefSplitter2.HasValue)
                    ReinitializeGridStructure(restoredVkoefSplitter1.Value, restoredVkoefSplitter2.Value, columns);
                else
                    ReinitializeGridStructure(7, 2, columns);
            }

            if (chart != null)
            {
                chart.Layout.Column = 0;
                chart.Layout.ColumnSpan = 1;

                if (!TimeSalesVisible && !PowerTradesPanelVisible)
                {
                    chart.Layout.ColumnSpan = 5;
                }

                // The order entry width and the 30-unit sidebar both reserve chart margin. With
                // OeAlignment 0 they are summed into the first argument of Add and the third
                // becomes 0. Example: OeWidth 200 with the sidebar shown gives 230 and 0.
                double leftMargin = ShowOe ? OeWidth : 0;
                double rightMargin = ShowSideBar ? 30 : 0;

                if (OeAlignment == 0)
                {
                    rightMargin += leftMargin;
                    leftMargin = 0;
                }

                chart.Layout.Margin = base.NonClientMargin.Add(rightMargin, verticalOffsetMiddle, leftMargin, verticalOffsetBottom);
            }

            if (topToolBarRenderer != null)
            {
                topToolBarRenderer.Layout.VerticalAlignment = NativeVerticalAlignment.Top;
                topToolBarRenderer.Layout.Margin = base.NonClientMargin;
                topToolBarRenderer.Layout.Height = 30;
                topToolBarRenderer.Padding = new NativeThickness(5, 5, 5, 5);
            }

            var verticalMarginHeader = base.NonClientMargin.Add(0, verticalOffsetMiddle, 0, verticalOffsetBottom);
            this.sidebarManager?.OnLayoutUpdated(verticalMarginHeader, captionVisible);

            // The 30-unit sidebar offset applies unless OeAlignment is 1; alignment 1 also
            // right-aligns the order entry window.
            int horizontalOffset = OeAlignment != 1 ? ShowSideBar ? 30 : 0 : 0;
            var horizontalMargin = base.NonClientMargin.Add(horizontalOffset, verticalOffsetMiddle, 0, verticalOffsetBottom);

            if (oePlugin?.Window?.Layout != null)
            {
                oePlugin.Window.Layout.Margin = horizontalMargin;
                oePlugin.Window.Layout.HorizontalAlignment = OeAlignment == 1 ? NativeHorizontalAlignment.Right : NativeHorizontalAlignment.Left;
                oePlugin.Window.Layout.Width = OeWidth;

                // The order entry window takes the chart's column and span set above.
                oePlugin.Window.Layout.Column = chart.Layout.Column;
                oePlugin.Window.Layout.ColumnSpan = chart.Layout.ColumnSpan;
            }


            INativeControl[] splliterls = new[] { this.verticalSplitter1, this.verticalSplitter2 };

            // Splitter i is visible only when more than i side panels are shown: one panel shows
            // the first splitter, two show both.
            for (int i = 0; i < splliterls.Length; i++)
            {
                splliterls[i].Layout.Visible = columns > i;
                splliterls[i].Layout.Margin = new NativeThickness(
                    left: 0,
                    top: verticalOffsetMiddle + this.NonClientMargin.Top,
                    right: 0,
                    bottom: verticalOffsetBottom + this.NonClientMargin.Bottom);
            }

            // The volume analysis bar spans all five grid columns.
            this.VolumeAnalisisBar?.OnLayoutUpdated(this.NonClientMargin, columnSpan: 5);
        }
    }
}
