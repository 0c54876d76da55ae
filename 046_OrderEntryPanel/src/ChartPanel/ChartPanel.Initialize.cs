/*
 * Builds the chart panel's working parts when the plugin starts. It sets up a grid with two
 * vertical splitters and creates the chart through an overridable factory. It then connects the
 * chart's request and status events to the panel's own toggle properties and handlers. Next it
 * builds the exporter, sidebar manager and volume analysis bar, calling Initialize on each right
 * after construction. It fills the top toolbar with symbol, timeframe, range and style controls
 * and with trading toggle buttons, and registers the symbol-mapping and linking services last.
 * Localize sets tooltips on the same toolbar items, so it depends on Initialize having run first.
 */
using System;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking;
using TradingPlatform.PresentationLayer.Plugins.Services.SymbolsMapping;
using TradingPlatform.PresentationLayer.Renderers.Chart.VolumeAnalysisRenderers.PowerTrades;
using TradingPlatform.PresentationLayer.Renderers.Toolbar;

namespace ChartPanel
{
    public partial class ChartPanel : TradingPlatform.PresentationLayer.Plugins.Plugin, TradingPlatform.PresentationLayer.Renderers.LadderView.IGetOrderParameters, TradingPlatform.PresentationLayer.Plugins.IIndicatorSupportedPlugin, TradingPlatform.PresentationLayer.Plugins.IAggregationSupportedPlugin, TradingPlatform.PresentationLayer.Plugins.IDrawingToolSupportedPlugin, TradingPlatform.PresentationLayer.Plugins.Services.SymbolsMapping.ISymbolsMappingDependency, TradingPlatform.PresentationLayer.Plugins.Services.Linking.ILinkable, TradingPlatform.PresentationLayer.Plugins.Services.Linking.ILinkingArgumentProvider, TradingPlatform.PresentationLayer.Plugins.Services.Linking.ILinkingArgumentHandler, TradingPlatform.PresentationLayer.Plugins.ISupportGlobalRefreshAndReloadHistory
    {
        /// <summary>
        /// The order of steps matters: base.Window must exist before any splitter, chart or toolbar
        /// is created, FormattedValueProvider must be set before ChartFactory reads it, and
        /// InitializeSymbolLookup must run before symbolController is added to the toolbar or used
        /// by the SymbolChangingRequested handler.
        /// </summary>
        public override void Initialize()
        {
            // Runs first because every later step uses base.Window, which the base plugin
            // provides.
            base.Initialize();
            base.AllowDataExport = true;
            ReinitializeGridStructure(7d, 2d, 0);
            // The two splitters go in grid columns 3 and 1, and the chart is later limited to a
            // single column, so the other columns are left for the panels placed beside it.
            this.verticalSplitter2 = base.Window.CreateSplitterControl(TradingPlatform.PresentationLayer.Plugins.NativeSplitterType.Vertical);
            this.verticalSplitter2.Layout.Column = 3;
            this.verticalSplitter1 = base.Window.CreateSplitterControl(TradingPlatform.PresentationLayer.Plugins.NativeSplitterType.Vertical);
            this.verticalSplitter1.Layout.Column = 1;
            // Must be assigned before the next line, because ChartFactory passes
            // FormattedValueProvider into the chart's constructor.
            this.FormattedValueProvider = new TradingPlatform.PresentationLayer.Plugins.FormattedValueProvider();
            this.chart = this.ChartFactory();
            ((TradingPlatform.PresentationLayer.Renderers.Renderer)(this.chart)).ContextMenuReady += new System.Action<TradingPlatform.PresentationLayer.Plugins.NativeContextMenu>(this.Chart_OnContextMenuReady);
            this.chart.ClipboardTextReady += new System.Action<System.String>(this.Chart_OnClipboardTextReady);
            ((TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.MVC.Model.MvcModelBase<TradingPlatform.PresentationLayer.Renderers.Chart.ModelDataType>)(this.chart.Model)).ModelItemChanged += new TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.MVC.Model.MvcModelItemChangedHandler<TradingPlatform.PresentationLayer.Renderers.Chart.ModelDataType>(this.Model_ModelItemChanged);
            // Keeps the toolbar's mouse trading button in step when the chart changes that mode by
            // itself.
            this.chart.MouseTradingEnabledChanged += new System.Action(() =>
            {
                this.UpdateMouseTradingButton();
            });
            // Selected-bar and power trades area events go to panel handlers, which keep the power
            // trades panel in sync with what the chart shows.
            this.chart.barSelectorRenderer.SelectedBarChanged += new System.Action<System.DateTime, System.DateTime>(this.BarSelectorRenderer_SelectedBarChanged);
            this.chart.PowerTradesRenderer.OnNewAreaAdded += new System.Action<TradingPlatform.PresentationLayer.Renderers.Chart.VolumeAnalysisRenderers.PowerTrades.PowerTradesArea>(this.PowerTradesRenderer_OnNewAreaAdded);
            this.chart.PowerTradesRenderer.OnAreaSelected += new System.Action<System.DateTime>(this.PowerTradesRenderer_OnAreaSelected);
            this.chart.PowerTradesRenderer.OnClearAll += new System.Action<System.Int32>(this.PowerTradesRenderer_OnClearAll);
            ((TradingPlatform.PresentationLayer.Renderers.Chart.ChartBaseRenderer)(this.chart.QuickOERenderer)).Visible = false;
            if ((System.Object)this.chart.EndofBarRenderer != null)
            {
                ((TradingPlatform.PresentationLayer.Renderers.Chart.ChartBaseRenderer)(this.chart.EndofBarRenderer)).Visible = false;
            }

            this.chart.SendingSource = this.SendingSource;
            ((TradingPlatform.PresentationLayer.Renderers.Renderer)(this.chart)).Layout.ColumnSpan = 1;
            // These command objects wrap the chart, so showing Quick OE or End of Bar goes through
            // chart commands rather than setting renderer visibility directly.
            this.showQuickOeCommand = new TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General.View.ShowQuickOrderEntryChartCommand(this.chart);
            this.showEndOfBarCommand = new TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General.View.ShowEndOfBarChartCommand(this.chart);
            this.InitializeSymbolLookup();
            // The observer is active from the start, and each of its state changes is reported
            // through DataLatencyObserver_OnStateChanged.
            this.dataLatencyObserver = new TradingPlatform.PresentationLayer.Plugins.Renderers.DataLatencyObserver()
            {
                IsActive = true,
            };
            this.dataLatencyObserver.OnStateChanged += new System.Action(this.DataLatencyObserver_OnStateChanged);
            // A new panel starts on the default history aggregation.
            this.CurrentHistoryAggregation = this.DefaultHistoryAggregation;
            // These handlers are attached to the shared Core instance rather than to the chart.
            // Trading status and account parameter changes therefore reach the panel even when the
            // chart raised nothing.
            TradingPlatform.BusinessLayer.Core.Instance.OnTradingStatusChanged += new System.Action<TradingPlatform.BusinessLayer.TradingStatus>(this.Instance_TradingLockedStatusChanged);
            TradingPlatform.BusinessLayer.Core.Instance.CustomAccountPropertiesProvider.ParametersChanged += new System.Action(this.Instance_AccountLockedStatusChanged);
            this.chart.SettingsRequested += new System.Action<System.String>((group) =>
            {
                this.ShowPanelSettings(group, null);
            });
            this.chart.VASettingsRequested += new System.Action<System.String>((group) =>
            {
                this.ShowVASettings(group);
            });
            this.chart.SymbolChangingRequested += new System.Action(() =>
            {
                // Relies on symbolController having been created by InitializeSymbolLookup earlier
                // in this method.
                this.symbolController.ShowLookup();
            });
            // This handler and RangeController_ValueChanged form a two-way link: the chart pushes
            // its range into the combo box, and the combo box pushes user choices back.
            this.chart.OnRangeChanged += new System.Action(() =>
            {
                this.UpdateRangeControllerValue();
            });
            this.chart.OnPowerTradesVisibilityChanged += new System.Action<System.Boolean, System.Boolean>((state, needClearTable) =>
            {
                // The power trades panel shows only when the chart turns it on and the view mode
                // is not None. For example, state true with ViewMode None still hides it.
                this.PowerTradesPanelVisible = state && this.chart.PowerTradesSettingsManager.ViewMode != PowerTradesViewMode.None;
                if (needClearTable)
                {
                    // The -1 argument is what this handler passes to ClearPowerTradesPanel
                    // whenever the chart asks for the table to be cleared.
                    this.ClearPowerTradesPanel(-1);
                }
            });
            this.chart.AggregationChangingRequested += new System.Action(() =>
            {
                // TfController_Click also handles clicks on the timeframe button, and here it gets
                // a null sender. Task.Factory.StartNew runs it on a thread-pool thread, so the
                // chart's event returns right away and the handler does not run on the raising
                // thread.
                System.Threading.Tasks.Task.Factory.StartNew(new System.Action(() =>
                {
                    this.TfController_Click(null);
                }));
            });
            // Each chart toolbar request comes as a pair. The Requested event flips the matching
            // panel property, and the StatusRequested event writes that property's current value
            // into ea.Status, so the chart can show the check state. Both events in a pair must
            // read the same property.
            this.chart.ShowToolbarRequested += new System.Action(() =>
            {
                this.ShowToolBar = !this.ShowToolBar;
            });
            this.chart.ShowToolbarStatusRequested += new System.Action<TradingPlatform.PresentationLayer.Renderers.Chart.ShowToolBarStatusEventArgs>((ea) =>
            {
                ea.Status = this.ShowToolBar;
            });
            this.chart.ShowTimeSalesRequested += new System.Action(() =>
            {
                this.TimeSalesVisible = !this.TimeSalesVisible;
            });
            this.chart.ShowTimeSalesStatusRequested += new System.Action<TradingPlatform.PresentationLayer.Renderers.Chart.ShowToolBarStatusEventArgs>((ea) =>
            {
                ea.Status = this.TimeSalesVisible;
            });
            this.chart.ShowVAToolbarRequested += new System.Action(() =>
            {
                this.ShowVABar = !this.ShowVABar;
            });
            this.chart.ShowTradingToolbarRequested += new System.Action(() =>
            {
                this.ShowOe = !this.ShowOe;
            });
            this.chart.ShowTradingToolbarStatusRequested += new System.Action<TradingPlatform.PresentationLayer.Renderers.Chart.ShowToolBarStatusEventArgs>((ea) =>
            {
                ea.Status = this.ShowOe;
            });
            this.chart.ShowObjectsToolbarRequested += new System.Action(() =>
            {
                this.ShowSideBar = !this.ShowSideBar;
            });
            this.chart.ShowObjectsToolbarStatusRequested += new System.Action<TradingPlatform.PresentationLayer.Renderers.Chart.ShowToolBarStatusEventArgs>((ea) =>
            {
                ea.Status = this.ShowSideBar;
            });
            this.chart.ShowVAToolbarStatusRequested += new System.Action<TradingPlatform.PresentationLayer.Renderers.Chart.ShowToolBarStatusEventArgs>((ea) =>
            {
                ea.Status = this.ShowVABar;
            });
            this.chart.ExportScreenRequested += new System.Action(() =>
            {
                this.ExportData();
            });
            // Replaces the default plugin title with one bound to this panel.
            this.CustomPluginTitle = new global::ChartPanel.ChartPanelPluginTitle(this);
            // The export file name comes from the virtual DefaultExportFileName, so subclasses can
            // rename exports without changing this method.
            this.chartDataExporter = new global::ChartPanel.Export.ChartDataGroupExporter(this.chart, DefaultExportFileName);
            this.chartDataExporter.Initialize();
            // The sidebar manager and volume analysis bar both get the same window and chart as
            // the panel. Their Initialize calls come right after construction and before Localize
            // can reach them.
            this.sidebarManager = new global::ChartPanel.SidebarManager(base.Window, this.chart, this.ID, this);
            this.sidebarManager.Initialize();
            this.VolumeAnalisisBar = new VolumeAnalisisBar(base.Window, this.chart, this);
            this.VolumeAnalisisBar.Initialize();
            this.topToolBarRenderer = new TradingPlatform.PresentationLayer.Renderers.Toolbar.ToolBarRenderer(base.Window);
            // Each field is assigned inside the AddItem argument, so storing the button and adding
            // it happen in one expression. Checked starts from the showSideBar field, so the
            // button matches the sidebar's current state.
            this.topToolBarRenderer.AddItem(this.showSideBarButton = new ToolBarRendererButtonItem()
            {
                Width = 20,
                Height = 20,
                Mode = ToolBarRendererImageButtonItemMode.ImageOnly,
                Padding = 5,
                Checked = showSideBar,
                Glyph = "\ue963"
            });
            // Besides the toolbar button, the sidebar can also be toggled through the chart's
            // ShowObjectsToolbarRequested event, which flips ShowSideBar.
            this.showSideBarButton.OnMouseClick += new System.Action<ToolBarRendererBaseItem>(this.OnPlusButtonClick);
            this.topToolBarRenderer.AddItem(this.symbolController);
            this.symbolController.Padding = 5;
            // A click on the timeframe button goes to the same TfController_Click that the chart's
            // AggregationChangingRequested event runs on a background task.
            this.topToolBarRenderer.AddItem(this.tfController = new TradingPlatform.PresentationLayer.Renderers.Toolbar.ToolBarRendererComboButtonItem()
            {
                Width = 145,
                Height = 20,
                TextCorrectionY = -2,
                Padding = 5
            });
            this.tfController.OnMouseClick += new System.Action<ToolBarRendererBaseItem>(this.TfController_Click);
            this.topToolBarRenderer.AddItem(this.rangeController = new TradingPlatform.PresentationLayer.Renderers.Toolbar.ToolbarRendererComboBoxItem()
            {
                Width = 95,
                Height = 20,
                TextCorrectionY = -2,
                Padding = 5
            });
            // Style changes from the combo box go to StyleController_ValueChanged. Unlike the
            // range box, no chart event is wired here to update it in return.
            this.rangeController.ValueChanged += new System.Action(this.RangeController_ValueChanged);
            this.topToolBarRenderer.AddItem(this.styleController = new TradingPlatform.PresentationLayer.Renderers.Toolbar.ToolbarRendererComboBoxItem()
            {
                Width = 95,
                Height = 20,
                TextCorrectionY = -2,
                Padding = 5
            });
            this.styleController.ValueChanged += new System.Action(this.StyleController_ValueChanged);
            this.topToolBarRenderer.AddItem(this.showVolAnalysisToolbarButton = new ToolBarRendererButtonItem()
            {
                Width = 20,
                Height = 20,
                Mode = ToolBarRendererImageButtonItemMode.ImageOnly,
                Padding = 5,
                Glyph = "\ue965",
                HorizontalAligment = ToolBarRendererBaseItemHorizontalAligment.Near
            });
            // Flips the same ShowVABar property as the chart's ShowVAToolbarRequested event, so
            // the toolbar button and the chart menu always act on one setting.
            this.showVolAnalysisToolbarButton.OnMouseClick += new System.Action<ToolBarRendererBaseItem>((e) =>
            {
                this.ShowVABar = !this.ShowVABar;
            });
            this.topToolBarRenderer.AddItem(this.separatorItem1 = new ToolBarRendererSeparatorItem()
            {
                HorizontalAligment = ToolBarRendererBaseItemHorizontalAligment.Near,
                Size = 20,
                Padding = 5,
                StartCoord = 5
            });
            this.topToolBarRenderer.AddItem(this.eventTradingButtonViewController = new ToolBarRendererButtonItem()
            {
                Width = 20,
                Height = 20,
                Mode = ToolBarRendererImageButtonItemMode.ImageOnly,
                Padding = 5,
                Glyph = "\ue98a",
                HorizontalAligment = ToolBarRendererBaseItemHorizontalAligment.Near
            });
            this.eventTradingButtonViewController.OnMouseClick += new System.Action<ToolBarRendererBaseItem>(this.EventTradingButtonItem_OnMouseClick);
            this.topToolBarRenderer.AddItem(this.mouseTradingButtonViewController = new TradingPlatform.PresentationLayer.Renderers.Toolbar.ToolBarRendererButtonItem()
            {
                Width = 20,
                Height = 20,
                Mode = TradingPlatform.PresentationLayer.Renderers.Toolbar.ToolBarRendererImageButtonItemMode.ImageOnly,
                Padding = 5,
                Glyph = "\ue93c",
                HorizontalAligment = ToolBarRendererBaseItemHorizontalAligment.Near
            });
            this.mouseTradingButtonViewController.OnMouseClick += new System.Action<ToolBarRendererBaseItem>(this.OnMouseTradingButton_Click);
            // InsertItem at the mouse trading button's index puts the keyboard trading button just
            // before it. Counting only the items added here, mouse trading sits at index 8. The
            // keyboard button takes index 8 and mouse trading moves to 9.
            this.topToolBarRenderer.InsertItem(this.enabledKeyBoardTradingButtonItem = new TradingPlatform.PresentationLayer.Renderers.Toolbar.ToolBarRendererButtonItem()
            {
                Width = 20,
                Height = 20,
                Mode = TradingPlatform.PresentationLayer.Renderers.Toolbar.ToolBarRendererImageButtonItemMode.ImageOnly,
                Padding = 5,
                Glyph = "\ue971",
                HorizontalAligment = ToolBarRendererBaseItemHorizontalAligment.Near
            }, this.topToolBarRenderer.Items.IndexOf(this.mouseTradingButtonViewController));
            this.enabledKeyBoardTradingButtonItem.OnMouseClick += new System.Action<ToolBarRendererBaseItem>(this.EnabledKeyBoardTradingButtonItem_OnMouseClick);
            this.topToolBarRenderer.AddItem(this.quickOEButtonViewController = new TradingPlatform.PresentationLayer.Renderers.Toolbar.ToolBarRendererButtonItem()
            {
                Width = 20,
                Height = 20,
                Mode = TradingPlatform.PresentationLayer.Renderers.Toolbar.ToolBarRendererImageButtonItemMode.ImageOnly,
                Padding = 5,
                Glyph = "\ue96d",
                HorizontalAligment = ToolBarRendererBaseItemHorizontalAligment.Near
            });
            this.quickOEButtonViewController.OnMouseClick += new System.Action<ToolBarRendererBaseItem>(this.OnQuickOEButton_Click);
            this.topToolBarRenderer.AddItem(this.endofbarButtonViewController = new TradingPlatform.PresentationLayer.Renderers.Toolbar.ToolBarRendererButtonItem()
            {
                Width = 20,
                Height = 20,
                Mode = TradingPlatform.PresentationLayer.Renderers.Toolbar.ToolBarRendererImageButtonItemMode.ImageOnly,
                Padding = 5,
                Glyph = "\ue92d",
                HorizontalAligment = ToolBarRendererBaseItemHorizontalAligment.Near
            });
            this.endofbarButtonViewController.OnMouseClick += new System.Action<ToolBarRendererBaseItem>(this.OnEndOfBarButton_Click);
            // The end of bar button is added but hidden, like the End of Bar renderer hidden
            // earlier in this method.
            this.endofbarButtonViewController.Visible = false;
            this.topToolBarRenderer.AddItem(this.separatorItem = new ToolBarRendererSeparatorItem()
            {
                HorizontalAligment = ToolBarRendererBaseItemHorizontalAligment.Near,
                Size = 20,
                Padding = 5,
                StartCoord = 5
            });
            // The quick trading button starts unchecked. Its click handler is attached further
            // down, after the event trading subscription.
            this.topToolBarRenderer.AddItem(this.showQuickTradingToolbarButton = new ToolBarRendererButtonItem()
            {
                Width = 20,
                Height = 20,
                Mode = ToolBarRendererImageButtonItemMode.ImageOnly,
                Padding = 5,
                Glyph = "\ue962",
                Checked = false,
                HorizontalAligment = ToolBarRendererBaseItemHorizontalAligment.Near
            });
            // The toolbar spans seven columns, while the chart occupies only one.
            this.topToolBarRenderer.Layout.ColumnSpan = 7;
            // When strike availability changes, the event trading button is updated. The direct
            // UpdateEvenTradingButton call just below sets its first state before any such event
            // arrives.
            this.chart.EventTradingRenderer.StrikesAvailabilityStateChanged += new System.Action(() =>
            {
                this.UpdateEvenTradingButton();
            });
            this.showQuickTradingToolbarButton.OnMouseClick += new System.Action<ToolBarRendererBaseItem>(this.ShowOeButton_Click);
            this.UpdateEvenTradingButton();
            // Symbol mapping is registered with no configuration. Linking is configured through
            // the callback to accept only AllowedLinkingScopes.
            this.RegisterService<SymbolsMappingPluginService>(null);
            this.RegisterService<LinkingPluginService>(s => s.AllowedScopes = AllowedLinkingScopes);
        }

        /// <summary>
        /// Reports a delay in whole milliseconds, or 0 when the observer sees no delay. The int
        /// cast drops any fraction: a latency of 1500.7 ms is passed as 1500.
        /// </summary>
        private void DataLatencyObserver_OnStateChanged()
        {
            this.UpdateDelayState(this.dataLatencyObserver.HasDataDelay ? (int)this.dataLatencyObserver.DataLatency.TotalMilliseconds : 0);
        }

        /// <summary>
        /// Used as the base name given to the chart data exporter in Initialize.
        /// </summary>
        protected virtual string DefaultExportFileName => "Chart";

        /// <summary>
        /// A subclass can override this to supply its own chart. The chart gets the panel's window,
        /// the panel itself and the FormattedValueProvider, which Initialize sets before the call.
        /// </summary>
        protected virtual TradingPlatform.PresentationLayer.Renderers.Chart.Chart ChartFactory()
        {
            return new TradingPlatform.PresentationLayer.Renderers.Chart.Chart(base.Window, this, FormattedValueProvider);
        }

        /// <summary>
        /// Creates the symbol picker that Initialize later places on the toolbar and that the
        /// chart's symbol-change request opens. It is owned by this panel and also lists historical
        /// symbols.
        /// </summary>
        protected virtual void InitializeSymbolLookup()
        {
            this.symbolController = new TradingPlatform.PresentationLayer.Renderers.Toolbar.ToolBarRendererSymbolItem()
            {
                AddHistoricaSymbols = true,
                Owner = this
            };
            this.symbolController.ValueChanged += new System.Action(this.SymbolController_ValueChanged);
            // Drag-and-drop from the symbol picker is passed to SymbolController_OnDoDragDrop as
            // an object array.
            this.symbolController.OnDoDragDrop += new System.Action<System.Object[]>(this.SymbolController_OnDoDragDrop);
        }

        /// <summary>
        /// The chart is accessed with a null check, but the toolbar items, sidebar manager and
        /// volume analysis bar are used directly. Calling this before Initialize would throw a
        /// NullReferenceException.
        /// </summary>
        public override void Localize()
        {
            base.Localize();
            this.chart?.Localize();
            this.showSideBarButton.Tooltip = loc._("Show/Hide objects toolbar", null, "C:\\Gitlab-Runner\\builds\\2cX5BNLP\\0\\client\\terminal\\development\\PresentationLayer\\Plug-ins\\Panels\\ChartPanel\\ChartPanel.cs");
            this.styleController.Tooltip = loc._("Chart style", null, "C:\\Gitlab-Runner\\builds\\2cX5BNLP\\0\\client\\terminal\\development\\PresentationLayer\\Plug-ins\\Panels\\ChartPanel\\ChartPanel.cs");
            this.rangeController.Tooltip = loc._("Depth of history", null, "C:\\Gitlab-Runner\\builds\\2cX5BNLP\\0\\client\\terminal\\development\\PresentationLayer\\Plug-ins\\Panels\\ChartPanel\\ChartPanel.cs");
            // The range and style combo boxes localize their own item texts, using the plugin's
            // folder name.
            this.rangeController.Localize(this.PluginInfo.FolderName);
            this.mouseTradingButtonViewController.Tooltip = loc._("Mouse trading", null, "C:\\Gitlab-Runner\\builds\\2cX5BNLP\\0\\client\\terminal\\development\\PresentationLayer\\Plug-ins\\Panels\\ChartPanel\\ChartPanel.cs");
            this.enabledKeyBoardTradingButtonItem.Tooltip = loc._("Enable keyboard trading", null, "C:\\Gitlab-Runner\\builds\\2cX5BNLP\\0\\client\\terminal\\development\\PresentationLayer\\Plug-ins\\Panels\\ChartPanel\\ChartPanel.cs");
            this.quickOEButtonViewController.Tooltip = loc._("Show/Hide Quick OE", null, "C:\\Gitlab-Runner\\builds\\2cX5BNLP\\0\\client\\terminal\\development\\PresentationLayer\\Plug-ins\\Panels\\ChartPanel\\ChartPanel.cs");
            this.endofbarButtonViewController.Tooltip = loc._("Show/Hide End of Bar", null, "C:\\Gitlab-Runner\\builds\\2cX5BNLP\\0\\client\\terminal\\development\\PresentationLayer\\Plug-ins\\Panels\\ChartPanel\\ChartPanel.cs");
            this.showVolAnalysisToolbarButton.Tooltip = loc._("Show/Hide Volume Analysis toolbar", null, "C:\\Gitlab-Runner\\builds\\2cX5BNLP\\0\\client\\terminal\\development\\PresentationLayer\\Plug-ins\\Panels\\ChartPanel\\ChartPanel.cs");
            this.showQuickTradingToolbarButton.Tooltip = loc._("Show/Hide quick trading toolbar", null, "C:\\Gitlab-Runner\\builds\\2cX5BNLP\\0\\client\\terminal\\development\\PresentationLayer\\Plug-ins\\Panels\\ChartPanel\\ChartPanel.cs");
            this.eventTradingButtonViewController.Tooltip = loc._("Show/Hide Event Trading (if available for selected symbol)", null, "C:\\Gitlab-Runner\\builds\\2cX5BNLP\\0\\client\\terminal\\development\\PresentationLayer\\Plug-ins\\Panels\\ChartPanel\\ChartPanel.cs");
            this.sidebarManager.Localize();
            this.VolumeAnalisisBar.Localize();
            // Refreshes the timeframe button's text after localization, so its label uses the
            // current language too.
            this.UpdateTFControllerValue();
            this.styleController.Localize(this.PluginInfo.FolderName);
        }
    }
}
