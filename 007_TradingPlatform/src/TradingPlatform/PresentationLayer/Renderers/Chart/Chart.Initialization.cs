/*
 * Builds a chart control and wires together its model, controller, renderers, windows and
 * settings. The constructor creates the MVC model, caches and settings first, then
 * InitializeRenderers builds the main window, its renderer stack and the windows container, and
 * only after that applies the theme and subscribes to platform-wide events. The other methods keep
 * that structure up to date. Windows are added and removed with their heights rebalanced, price
 * scale widths are measured across windows and overlays, and each frame DrawBitmap paints the
 * background, syncs sub-windows and overlays to the main window, and caches screen data before
 * base drawing runs. DisablePainting, set while the theme changes, makes DrawBitmap skip a frame.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Linq;
using System.Threading;

using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.MVC.Model;
using TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.MVC.View;
using TradingPlatform.PresentationLayer.Plugins.Themes;
using TradingPlatform.PresentationLayer.Plugins.Utils;
using TradingPlatform.PresentationLayer.Renderers.Chart.ChartCanvas;
using TradingPlatform.PresentationLayer.Renderers.Chart.LiquidationsChart;
using TradingPlatform.PresentationLayer.Renderers.Chart.TooltipRenderer;
using TradingPlatform.PresentationLayer.Renderers.Chart.Undo;
using TradingPlatform.PresentationLayer.Renderers.Chart.VolumeAnalysisRenderers;
using TradingPlatform.PresentationLayer.Renderers.Chart.VolumeAnalysisRenderers.PowerTrades;
using TradingPlatform.PresentationLayer.Renderers.LadderView;
using Application = TradingPlatform.PresentationLayer.Plugins.Application;
using Color = System.Drawing.Color;
using TradingPlatform.PresentationLayer.Renderers.Chart.Drawings;
using TradingPlatform.PresentationLayer.Renderers.Chart.Events;
using static TradingPlatform.PresentationLayer.Plugins.Resources;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public partial class Chart : ChartBase, ICustomizable, IScrollableChart, ICrosshairable, IMvcView<ModelDataType>, IChart
    {
        /// <summary>
        /// Held behind the IChartDrawingsCollection interface and set to a CompositeToolsCache once
        /// per chart, so the field itself never changes.
        /// </summary>
        private readonly IChartDrawingsCollection customToolsCache = new CompositeToolsCache();
        private readonly object _overlaysLock = new object();
        /// <summary>
        /// Overlay list created empty; paired with a dedicated lock object declared just above it.
        /// </summary>
        private readonly List<ChartOverlay> _overlays = new List<ChartOverlay>();
        /// <summary>
        /// The order of steps matters: InitializeRenderers reads NewToolStrategy, ChartID,
        /// GetOrderParametersObject, PowerTradesSettingsManager and timeScaleRendererSettings, so
        /// all of them are set before it is called. Several virtual factories (CreateMvcModel,
        /// CashItemFactory, ChartWindowFactory, InitializeSpreadRenderer and others) run from here.
        /// In C# an override therefore runs before a derived class's constructor body and must not
        /// depend on state set there.
        /// </summary>
        public Chart(INativeWindow window,
            IGetOrderParameters getOrderParametersObject,
            IFormattedValueProvider formattedValueProvider) : base(window)
        {
            // Must exist before InitializeRenderers adds to it and before OnThemeChanged iterates
            // it.
            drawingRenderers = new List<ChartBaseRenderer>();
            PlatesAlignmentMode = ChartPlateRendererAlignmentMode.Vertical;
            // Centered text on a single line; text that does not fit is cut with an ellipsis
            // instead of wrapping.
            sf = new StringFormat()
            {
                LineAlignment = StringAlignment.Center,
                Alignment = StringAlignment.Center,
                FormatFlags = StringFormatFlags.NoWrap,
                Trimming = StringTrimming.EllipsisCharacter
            };

            // The value 10 below is read in the unit chosen here, a percentage.
            MarginRightMeasurement = ChartMarginMeasurement.Percentage;
            MarginRight = 10;
            ShowPriceScale = true;

            // The model comes first because the controller, the cash item series settings and the
            // ModelItemChanged subscription all depend on it.
            Model = CreateMvcModel();
            // The controller starts with chart refreshes suspended.
            Controller = new ChartMvcController(this)
            {
                SuspendRefreshChart = true
            };

            Model.ModelItemChanged += new MvcModelItemChangedHandler<ModelDataType>(ModelItemChanged);

            cashItemSeriesSettings = new ChartCashItemSeriesSettings(Model);
            // Takes the first 8 of the 16 bytes of a new GUID as a 64-bit identifier; it is set
            // before InitializeRenderers because ChartToolRenderer receives it.
            ChartID = BitConverter.ToInt64(Guid.NewGuid().ToByteArray());
            cashItem = CashItemFactory();
            GetOrderParametersObject = getOrderParametersObject;
            this._formattedValueProvider = formattedValueProvider;

            // Undo and redo start disabled on the command processor.
            _commandProcessor = new Commands.ChartCommandProcessor
            {
                IsUndoRedoAllowed = false
            };

            alertsToolsCache = new AlertsToolsCache(this);
            dataCacheToolsManagers = new DataCacheToolsManagers(this);
            // New drawing tools are created through DataCacheTool.Create; InitializeRenderers
            // hands this strategy to the ChartNewToolRenderer it builds.
            NewToolStrategy = new DrawingToolStrategy(DataCacheTool.Create, this);
            PowerTradesSettingsManager = new PowerTradesSettingsManager(this);

            // Both settings objects are needed before InitializeRenderers, which passes
            // timeScaleRendererSettings to the time separators renderer and the time scale
            // renderer.
            priceScaleRendererSettings = new ChartPriceScaleRendererSettings();
            timeScaleRendererSettings = new ChartTimeScaleRendererSettings();

            AllowLockAspecRatio = true;

            // Builds the main window, the windows container and every renderer. Everything after
            // this line may assume they exist.
            InitializeRenderers();

            // Runs after InitializeRenderers so that drawingRenderers and the scale settings it
            // themes are already populated.
            OnThemeChanged();

            PowerTradesSettingsManager.Initialize();
            SnapToCandle = true;
            BackgroundImagePath = string.Empty;

            // Four tooltips, each shown when its predicate returns true. The last two stay up
            // indefinitely, and the last one takes its color from a delegate that is evaluated
            // each time it is needed.
            TradingTooltips = new List<TradingTooltip>
            {
                new TradingTooltip(CanShowChangePriceTooltip)
                {
                    Text = StringProvider.PressCtlrAndClickToTradeChartElementsToChangePrice
                },

                new TradingTooltip(CanShowChangeStopLimitTooltip)
                {
                    Text = StringProvider.PressCtrlAndClickToTradeChartElementsToChangeStopLimit
                },

                new TradingTooltip(CanShowMultipleSelectionTooltip)
                {
                    Text = StringProvider.TradingMode_PressShiftForSelectingMultipleObjects,
                    Duration = Timeout.InfiniteTimeSpan
                },

                new TradingTooltip(CanShowOtherSymbolOrdersTooltip)
                {
                    Text = StringProvider.TradingMode_PressShiftAndCtrlToViewOpenOrdersThatDoesNotMatchWithCurrentSymbol,
                    Duration = Timeout.InfiniteTimeSpan,
                    GetColorFunc = () => Utils.BrightColor
                }
            };

            // Called after AllowLockAspecRatio is enabled above, so the reset sees the enabled
            // state.
            ResetLockAspectRatio();
            PowerTradesSettingsManager.OnViewModeChanged += PowerTradesSettingsManager_OnViewModeChanged;

            ((IndicatorBypass.BypassableIndicator)BuiltInIndicators.PowerVolumes.Instance).ConfigureBypassMode(false);

            ((IndicatorBypass.BypassableIndicator)BuiltInIndicators.PowerTrades.Instance).ConfigureBypassMode(false);

            // Subscriptions to platform-wide events come last, so their handlers, which use
            // crossHairRenderer and other renderers, cannot fire against a half-built chart.
            Core.Instance.Indicators.ScriptUpdated += onIndicatorUpdated;
            ChartCrossHairSynchronizer.Instance.Updated += onCrosshairUpdated;
            Core.Instance.Licences.LicenceRulesUpdated += AllLicenceRule_Updated;
        }

        /// <summary>
        /// Re-checks which indicators are allowed and then raises the visibility change, so
        /// listeners react to the updated availability.
        /// </summary>
        private void OnLicenceRulesUpdate()
        {
            CheckIndicatorsAvailability();
            CallVisibility_Changed();
        }

        /// <summary>
        /// Handler for the shared crosshair synchronizer. It redraws when the synchronizer applies
        /// to this chart, and for the two scroll synchronization types it also moves the chart to
        /// the synchronized time.
        /// </summary>
        private void onCrosshairUpdated()
        {
            try
            {
                if(ChartCrossHairSynchronizer.Instance.IsAppliedToChart(this, out var isSameSymbol, out var isAllCharts))
                {
                    if(crossHairRenderer.SynhronizationType == ChartCrossHairRendererSynhronizationType.AllChartWithSameSymbolScroll
                    || crossHairRenderer.SynhronizationType == ChartCrossHairRendererSynhronizationType.AllChartsScroll)
                    {
                        // The synchronized time is a tick count read as UTC and mapped to a bar
                        // index; a negative result means no bar matched, and the position is then
                        // left unchanged.
                        var idx = MainWindow.CoordinatesConverter.GetBarIndex(new DateTime(ChartCrossHairSynchronizer.Instance.Time, DateTimeKind.Utc));
                        if(idx >= 0)
                        {
                            // Adds half of MainWindow.im to the bar index; for example idx 100
                            // with im 40 gives 120.0.
                            var i1 = idx + MainWindow.im / 2d;
                            CheckAndSeti1(i1);
                        }
                    }

                    // Redraws even when the synchronization type is not a scroll type, so the
                    // crosshair position still refreshes.
                    RedrawBuffer();
                }
            }
            catch(Exception ex)
            {
                // Failures are logged rather than rethrown, so an error here never propagates out
                // of the synchronizer's event.
                Core.Instance.Loggers.Log(ex);
            }
        }

        private void PowerTradesSettingsManager_OnViewModeChanged(PowerTradesViewMode powerTradesViewMode)
        {
            // View mode changes are ignored while power trades are disabled.
            if(!PowerTradesSettingsManager.PowerTradesEnabled)
                return;

            CallOnPowerTradesVisibilityChanged(true);
        }

        /// <summary>
        /// Can be overridden in descedants to create derived ChartWindow with some custom features/behavior, instead of overriding InitializeMainWindow method to initialize derived ChartWindow.
        /// </summary>
        /// <param name="priceScaleRender"><see cref="ChartPriceScaleRenderer"/></param>
        /// <returns><see cref="ChartWindow"/></returns>
        protected virtual ChartWindow ChartWindowFactory(ChartPriceScaleRenderer priceScaleRender, ChartPriceScaleRenderer leftPriceScaleRender)
        {
            // Called from InitializeRenderers for the main window and from AddChartWindow for each
            // additional window.
            return new ChartWindow(priceScaleRender, leftPriceScaleRender);
        }

        /// <summary>
        /// Can be overridden in descedants to create derived CashItem with some custom features/behavior.
        /// </summary>
        /// <returns><see cref="CashItem"/></returns>
        protected virtual CashItem CashItemFactory()
        {
            // Called from the constructor, so an override runs before a derived constructor body.
            return new CashItem();
        }

        /// <summary>
        /// Can be overridden in descedants to create derived <see cref="ChartMvcModel"/> with some custom features/behavior.
        /// </summary>
        /// <returns><see cref="ChartMvcModel"/></returns>
        protected virtual ChartMvcModel CreateMvcModel()
        {
            // Called first in the constructor; the controller and series settings are built on the
            // instance it returns.
            return new ChartMvcModel();
        }

        /// <summary>
        /// Waits for any drawing in progress and sets DisablePainting, so DrawBitmap returns early
        /// while fonts, colors and renderer resources are replaced. The finally block always clears
        /// the flag and marks the draw queue dirty, so a full redraw follows even when a step
        /// throws.
        /// </summary>
        public override void OnThemeChanged()
        {
            performingDrawQueue.WaitForFinishDrawing();
            DisablePainting = true;
            base.OnThemeChanged();

            try
            {
                // Each renderer in drawingRenderers is told the theme changed and given the value
                // true.
                foreach(var drawingRenderer in drawingRenderers)
                {
                    drawingRenderer.ThemeChanged(true);
                }

                if(Drawings is IThemeChanged drawings)
                {
                    drawings.OnThemeChanged();
                }

                // Null-conditional because either member may still be unset when this runs.
                VolumeAnalysisRenderersSet?.OnThemeChanged();
                PowerTradesSettingsManager?.OnThemeChanged();
                // The font is rebuilt on each theme change from the resource font.
                EvnorixChartFont = new Font(Plugins.Resources.Fonts.Regular9F, FontStyle.Regular);
                // Background colors are reset to the theme's secondary back color only when
                // layouts are being reset. Otherwise user-set colors survive a theme change.
                if (Utils.ResetLayouts)
                {
                    BottomColor = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;
                    TopColor = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;
                }

                priceScaleRendererSettings.ThemeChanged(true);
                timeScaleRendererSettings.ThemeChanged(true);
                (Drawings as IThemeChanged)?.OnThemeChanged();
            }
            catch (Exception e)
            {
                // Errors are logged so the finally block can still restore painting.
                Core.Instance.Loggers.Log(e);
            }
            finally
            {
                DisablePainting = false;
                performingDrawQueue.IsDirty = true;
            }
        }

        /// <summary>
        /// Occurs when the language changes.
        /// </summary>
        public override void Localize()
        {
            base.Localize();

            // Caches the localized keyboard trading text that DrawKeyBoardTradingStatus later
            // draws.
            keyboardTradingIsActiveStr = loc._(Plugins.Resources.Localization.KeyboardTradingIsActive, null, Plugins.Resources.Localization.KeyboardTradingIsActiveGroup);

            foreach (var tradingTooltip in TradingTooltips)
                tradingTooltip.Localize();

            // Walks every window of every container and re-localizes the Redo of each
            // ChartToolRenderer; ToList is needed because ForEach is defined on List.
            WindowsContainers.SelectMany(x => x.Windows).SelectMany(x => x.Renderers).OfType<ChartToolRenderer>().ToList().ForEach(x => x.Redo.Localize());
        }

        /// <summary>
        /// Builds the renderer graph. Each price scale renderer is created before its window and
        /// gets its Window assigned after the window exists. Renderers are appended to
        /// MainWindow.Renderers in the order of the Add calls. MainThreadRenderers is a separate
        /// list for the info window and disconnection indicator, and drawingRenderers is the list
        /// that OnThemeChanged iterates.
        /// </summary>
        private void InitializeRenderers()
        {
            var priceScaleRenderer = new ChartPriceScaleRenderer(this, ChartPriceScaleRendererWindowType.Main);
            var leftPriceScaleRenderer = new ChartPriceScaleRenderer(this, ChartPriceScaleRendererWindowType.Main);
            ToBeginRenderer = new ChartToBeginRenderer(this);
            ChartStateRenderer = new ClusterChartStateRenderer(this);
            sessionsRenderer = new ChartSessionsRenderer();
            leftPriceScaleRenderer.Alignment = ChartPriceScaleRendererAlignment.Left;
            // A single new-tool renderer is shared by the trading tools renderer, the tools
            // renderer and, through GetRenderer, every window created later by AddChartWindow.
            var newToolRenderer = new ChartNewToolRenderer(NewToolStrategy);

            EvnorixChartTradingToolsRenderer = new ChartTradingToolsRenderer(GetOrderParametersObject, this, newToolRenderer, NativeControl);
            ToolsRenderer = new ChartToolRenderer(ChartID, this, null, newToolRenderer, NativeControl);

            // Built through the virtual factory, so a derived chart can supply its own main window
            // type.
            MainWindow = ChartWindowFactory(priceScaleRenderer, leftPriceScaleRenderer);
            MainWindow.OnValidateCalcScales += ValidateCalcScalesForMainWindow;
            MainWindow.Renderers.Add(sessionsRenderer);
            MainWindow.Renderers.Add(InitializeTimeSeparatorsRenderer(timeScaleRendererSettings));
            MainWindow.Renderers.Add(ToBeginRenderer);
            MainWindow.Renderers.Add(ChartStateRenderer);
            MainWindow.Renderers.Add(EvnorixChartTradingToolsRenderer);
            MainWindow.Renderers.Add(ToolsRenderer);

            // Connects the main window's coordinate conversion to the main cash item series.
            InitializePointsConverterForWindow(MainWindow, MainCashItemSeries);

            priceScaleRenderer.Window = MainWindow;
            leftPriceScaleRenderer.Window = MainWindow;
            DrawingSettingsToolbarRenderer = new ChartDrawingSettingsToolbarRenderer(this);

            mainPriceRenderer = new ChartMainPriceRenderer(this)
            {
                cashSettings = cashItemSeriesSettings
            };

            var toolsRenderer = new ChartCustomDrawingRenderer(this);
            MainWindow.Renderers.Add(ChartSpreadRenderer = InitializeSpreadRenderer());
            // Cast to the concrete container type because the virtual factory returns the base
            // type.
            windowsContainer = (ChartWindowsContainer)InitializeWindowsContainer();
            // After each resize, overlay windows are laid out again to match the new sizes.
            windowsContainer.AfterResizeWindows += windowsContainer_AfterResizeWindows;

            QuickOERenderer = new ChartQuickOERenderer(this, GetOrderParametersObject);
            EndofBarRenderer = new ChartEndOfBarRenderer(this, GetOrderParametersObject);

            // Initial size; LayoutWindowsContainers later overwrites Width and Height with the
            // control's size.
            windowsContainer.Rectangle = new Rectangle(0, 0, 100, 100);
            MainWindow.IsMainWindow = true;
            windowsContainer.Windows.Add(MainWindow);
            // Created after the container and main window exist; InitializeMainWindowRenderers and
            // InitializeMainWindowRenderers2 add their renderers at two separate points in the
            // list.
            VolumeAnalysisRenderersSet = new VolumeAnalysisRenderersSet(this);
            // When cluster visibility changes, bar widths are corrected for the cluster histogram.
            VolumeAnalysisRenderersSet.ClusterVisibleChanged += CorrectBarsWidthForClusterHistogram;
            // Built through a virtual method after MainWindow exists, since the default
            // implementation passes MainWindow in.
            InfoWindowRenderer = CreateInfoWindowRenderer();
            VolumeAnalysisRenderersSet.InitializeMainWindowRenderers();

            MainWindow.Renderers.Add(SymbolDescOnChartRenderer = new SymbolDescriptionOnChartRenderer());
            MainWindow.Renderers.Add(overlayStorageRenderer = new ChartOverlayStorageRenderer(this));
            MainWindow.Renderers.Add(MainWindow.IndicatorStorageRenderer = new ChartIndicatorStorageRenderer(this, true));
            MainWindow.Renderers.Add(PriceLevelsRenderer = new ChartPriceLevelsRenderer(this));
            MainWindow.Renderers.Add(toolsRenderer);
            MainWindow.Renderers.Add(volumeBarsRenderer = new ChartVolumeBarsRenderer(cashItemSeriesSettings));
            MainWindow.Renderers.Add(mainPriceRenderer);
            MainWindow.Renderers.Add(PowerTradesRenderer = new ChartPowerTradesRenderer(this, PowerTradesSettingsManager));
            MainWindow.Renderers.Add(newToolRenderer);
            MainWindow.Renderers.Add(ToolsRenderer);
            MainWindow.Renderers.Add(MainWindow.IndicatorStorageRenderer);
            MainWindow.Renderers.Add(PriceLevelsRenderer);

            VolumeAnalysisRenderersSet.InitializeMainWindowRenderers2();

            MainWindow.Renderers.Add(EvnorixChartScalingByRectangleRenderer = new ChartScalingByRectangleRenderer(this));
            MainWindow.Renderers.Add(new ChartTimeToNextBarRenderer(this));
            MainWindow.Renderers.Add(ChartSpreadRenderer = InitializeSpreadRenderer());
            MainWindow.Renderers.Add(EvnorixChartTradingToolsRenderer);
            MainWindow.Renderers.Add(toolsRenderer);
            MainWindow.Renderers.Add(ToBeginRenderer);
            MainWindow.Renderers.Add(barSelectorRenderer = new EvnorixChartBarSelectorRenderer(new BarSelectorSettings(), this));
            WindowsContainers.Add(windowsContainer);
            // Sub-windows created later by AddChartWindow point to the same container.
            MainWindow.WindowsContainer = windowsContainer;
            MainWindow.MainThreadRenderers.Add(InfoWindowRenderer);
            DisconnectionIndicatorRenderer = new DisconnectionIndicatorRenderer(GetOrderParametersObject);
            MainWindow.MainThreadRenderers.Add(DisconnectionIndicatorRenderer);
            drawingRenderers.Add(crossHairRenderer = new ChartCrossHairRenderer(this));

            SelectionRenderer = new ChartSelectionRenderer(this);

            drawingRenderers.Add(DrawingSettingsToolbarRenderer);
            drawingRenderers.Add(QuickOERenderer);
            drawingRenderers.Add(EventTradingRenderer = new ChartEventTradingRenderer(this));
            if (EndofBarRenderer != null)
            {
                drawingRenderers.Add(EndofBarRenderer);
            }
            drawingRenderers.Add(SelectionRenderer);
        }

        /// <summary>
        /// The default passes MainWindow, so calling it before InitializeRenderers assigns
        /// MainWindow would hand over a null window.
        /// </summary>
        protected virtual InfoWindowRenderer CreateInfoWindowRenderer()
        {
            return new InfoWindowRenderer(this, MainWindow);
        }

        /// <summary>
        /// Runs after the container resizes its windows, keeping overlay windows aligned to them.
        /// </summary>
        private void windowsContainer_AfterResizeWindows()
        {
            overlayStorageRenderer?.LayoutWindows();
        }

        /// <summary>
        /// Resets heights so the main window has 100 and every other window has 50. With more than
        /// five windows the others are scaled to share a total of 200. For example, seven windows
        /// give six others: 6 × 50 = 300 is scaled by 200/300, so each gets about 33.3. The
        /// container is then laid out.
        /// </summary>
        public void ArrangeAllWindows()
        {
            windowsContainer.mainWindow.HeightKoef = 100f;
            if (windowsContainer.Windows.Count > 1)
            {
                double KoefOneWindow = windowsContainer.mainWindow.HeightKoef / 2;
                for (int i = 0; i < windowsContainer.Windows.Count; i++)
                {
                    if (!windowsContainer.Windows[i].IsMainWindow)
                    {
                        windowsContainer.Windows[i].HeightKoef = KoefOneWindow;
                    }
                }

                if (windowsContainer.Windows.Count > 5)
                {
                    double neededKoef = 2 * windowsContainer.mainWindow.HeightKoef;
                    double actual = (windowsContainer.Windows.Count - 1) * KoefOneWindow;
                    for (int i = 0; i < windowsContainer.Windows.Count; i++)
                    {
                        if (!windowsContainer.Windows[i].IsMainWindow)
                        {
                            windowsContainer.Windows[i].HeightKoef *= neededKoef / actual;
                        }
                    }
                }
            }

            windowsContainer.LayoutWindows();
        }

        /// <summary>
        /// Called by AddChartWindow before the new window joins Windows, so the counts here exclude
        /// it. All heights are first rescaled so the main window is 100. The new window gets the
        /// average of the existing non-main heights, or 50 when only the main window exists.
        /// </summary>
        private void windowsContainer_NewWindowCreated(ChartWindow window)
        {
            double k = 100f / windowsContainer.mainWindow.HeightKoef;
            for (int i = 0; i < windowsContainer.Windows.Count; i++)
            {
                windowsContainer.Windows[i].HeightKoef *= k;
            }
            if (windowsContainer.Windows.Count == 1)
            {
                window.HeightKoef = windowsContainer.mainWindow.HeightKoef / 2;
            }
            if (windowsContainer.Windows.Count >= 2)
            {
                double sum = 0.0d;
                for (int i = 0; i < windowsContainer.Windows.Count; i++)
                {
                    if (!windowsContainer.Windows[i].IsMainWindow)
                    {
                        sum += windowsContainer.Windows[i].HeightKoef;
                    }
                }
                window.HeightKoef = sum / (windowsContainer.Windows.Count - 1);
                sum += window.HeightKoef;
                double needSum = 0;
				// With one existing sub-window the non-main total may reach 100, and with more it
				// may reach 200. For example, four sub-windows at 50 plus a new one at 50 sum to
				// 250, so each is scaled by 200/250 to 40.
				if (windowsContainer.Windows.Count == 2)
                {
					needSum = windowsContainer.mainWindow.HeightKoef;
				}
				if (windowsContainer.Windows.Count > 2)
				{
                    needSum = 2 * windowsContainer.mainWindow.HeightKoef;
                }
                if (sum > needSum)
                {
                    for (int i = 0; i < windowsContainer.Windows.Count; i++)
                    {
                        if (!windowsContainer.Windows[i].IsMainWindow)
                        {
                            windowsContainer.Windows[i].HeightKoef *= needSum / sum;
                        }
                    }
                    window.HeightKoef *= needSum / sum;
                }
            }
        }

        /// <summary>
        /// Virtual so a derived chart can supply its own spread renderer; InitializeRenderers calls
        /// it twice, and the field keeps the instance from the second call.
        /// </summary>
        protected virtual ChartSpreadRenderer InitializeSpreadRenderer()
        {
            return new ChartSpreadRenderer(this);
        }

        protected virtual ChartTimeSeparatorsRenderer InitializeTimeSeparatorsRenderer(ChartTimeScaleRendererSettings settings)
        {
            return new ChartTimeSeparatorsRenderer(this, settings);
        }

        /// <summary>
        /// The container gets its own time scale renderer, built on the shared
        /// timeScaleRendererSettings.
        /// </summary>
        protected virtual ChartWindowsContainerBase InitializeWindowsContainer()
        {
            return new ChartWindowsContainer(this, new ChartTimeScaleRenderer(this, timeScaleRendererSettings));
        }

        /// <summary>
        /// The overlay uses the chart's history type; its symbol is only assigned when one is
        /// given, otherwise it keeps the overlay's default.
        /// </summary>
        public virtual ChartOverlay InitializeChartOverlay(Symbol symbol = null)
        {
            var overlay = new ChartOverlay(this, ChartHistoryType);
            if (symbol != null)
                overlay.Symbol = symbol;
            return overlay;
        }

        /// <summary>
        /// Starts from the model's own history request parameters, so period and other settings
        /// match the main chart. Only the force-reload flag, symbol and cancellation token are set
        /// from the overlay.
        /// </summary>
        public virtual HistoryRequestParameters PrepareHistoryRequestForOverlay(ChartOverlay overlay, bool forceReload, CancellationToken cancellation)
        {
            var parameters = Model.CreateHistoryRequestParameters();
            parameters.ForceReload = forceReload;
            parameters.Symbol = overlay.Symbol;
            parameters.CancellationToken = cancellation;
            return parameters;
        }

        /// <summary>
        /// Creates an indicator sub-window with its own pair of price scale renderers. The shared
        /// tools and new-tool renderers are attached, together with a non-main indicator storage
        /// renderer and a custom drawing renderer. Heights are rebalanced before the window is
        /// added.
        /// </summary>
        private ChartWindow AddChartWindow()
        {
            var priceScaleRenderer = new ChartPriceScaleRenderer(this, ChartPriceScaleRendererWindowType.Indicator);
            var leftPriceScaleRender = new ChartPriceScaleRenderer(this, ChartPriceScaleRendererWindowType.Indicator)
            {
                Alignment = ChartPriceScaleRendererAlignment.Left
            };
            ToolsRenderer.CurrentSymbol = Instrument;
            var chartWindow = ChartWindowFactory(priceScaleRenderer, leftPriceScaleRender);
            InitializePointsConverterForWindow(chartWindow, mainPriceRenderer.Series as ChartCashItemSeries);

            chartWindow.WindowsContainer = windowsContainer;
            chartWindow.Renderers.Add(ToolsRenderer);
            // Inserting at index 1 needs at least one item already in the list, which the Add on
            // the previous line guarantees.
            chartWindow.Renderers.Insert(1, MainWindow.GetRenderer<ChartNewToolRenderer>());
            chartWindow.Renderers.Add(chartWindow.IndicatorStorageRenderer = new ChartIndicatorStorageRenderer(this, false));
            chartWindow.Renderers.Add(new ChartCustomDrawingRenderer(this));
            // Must run before Windows.Add, because the rebalancing counts only the existing
            // windows.
            windowsContainer_NewWindowCreated(chartWindow);
            windowsContainer.Windows.Add(chartWindow);

            priceScaleRenderer.Window = chartWindow;
            leftPriceScaleRender.Window = chartWindow;

            return chartWindow;
        }

        /// <summary>
        /// Removes every drawing tied to this window before disposing it. A drawing matches when
        /// its related-tools tag is a RelatedToolsIndexAttribute with an integer WindowIndex, and
        /// the Text parameter of that entry in its Data list equals the window's Text setting.
        /// </summary>
        private void RemoveChartWindow(ChartWindow window)
        {
            // ToList takes a snapshot, so Drawings is not modified while the query is still
            // enumerating it.
            var customObjects = Drawings.GetAll().Cast<DataCacheTool>().Where(x => x.Handle != null && window.Handle != null 
                && ((DataCacheToolWrapper)x.Handle).Settings.GetRelatedToolsParams().Tag is RelatedToolsIndexAttribute relatedToolsIndexAttribute 
                && relatedToolsIndexAttribute.WindowIndex is int index 
                && ((DataCacheToolWrapper)window.Handle).Settings.Text == (string)((DataCacheToolWrapper)x.Handle).Settings.Data[indexTeg.list][index].Parameters[DrawingParameterType.Text]).ToList();

            for (int i = 0; i < customObjects.Count; i++)
                Drawings.Remove(customObjects[i]);
            windowsContainer.Windows.Remove(window);
            window.Dispose();
        }

        /// <summary>
        /// Commit positions of the controls in which the chart is contained.
        /// </summary>
        public override void LayoutWindowsContainers()
        {
            try
            {
                if (windowsContainer != null)
                {
                    // The container takes w and h before base layout, so base layout runs with the
                    // current size.
                    windowsContainer.Rectangle.Width = w;
                    windowsContainer.Rectangle.Height = h;
                }

                base.LayoutWindowsContainers();

                if (ToBeginRenderer != null && windowsContainer != null && windowsContainer.scrollerRenderer != null)
                {
                    // After layout, the to-begin renderer is shown only when the scroller reports
                    // AdditionalVisability.
                    ToBeginRenderer.Visible = windowsContainer.scrollerRenderer.AdditionalVisability;
                }
            }
            catch (Exception e)
            {
                Core.Instance.Loggers.Log(e);
            }
        }

        /// <summary>
        /// Performs logic scales of all windows.
        /// </summary>
        public override void CalculateMinMax()
        {
            base.CalculateMinMax();
            // Overlays compute their own ranges after the base windows have computed theirs.
            overlayStorageRenderer?.CalculateMinMax();
        }

        /// <summary>
        /// Builds a new parameter object per call, with a new empty DrawPointers list and layout
        /// info measured on the given Graphics, so nothing carries over between calls.
        /// </summary>
        protected override object GetAdvancedParamsForRenderer(Graphics gr)
        {
            return new ChartRendererDrawingAdvancedParams
            {
                Symbol = Instrument,
                Account = Account,
                MainPriceRenderer = mainPriceRenderer,
                Font = EvnorixChartFont,
                CursorPosition = CursorPosition,
                HoverWindowXValue = HoverWindowXValue,
                HoverWindowYValue = HoverWindowYValue,
                EvnorixChart = this,
                DrawPointers = new List<DrawPointer>(),
                LayoutInfo = GetChartPriceScaleLayoutInfo(gr),
                formattedValueProvider = FormattedValueProvider
            };
        }
        /// <summary>
        /// Right scale width is the largest preferred width over all windows, rounded up to a
        /// multiple of 5 with a minimum of 46, or 0 when the price scale is hidden. For example, 43
        /// rounds to 45 and becomes 46, while 52 becomes 55. The left width comes from visible
        /// separate-scale overlays in the same way, except that 0 stays 0.
        /// </summary>
        public override ChartPriceScaleLayoutInfo GetChartPriceScaleLayoutInfo(Graphics gr)
        {
            ChartPriceScaleLayoutInfo res = new ChartPriceScaleLayoutInfo();
            int w = 0;
            for (int i = 0; i < windowsContainer.Windows.Count; i++)
            {
                // Null-conditional because MainCashItemSeries may be null, in which case null
                // settings are passed on.
                int nw = windowsContainer.Windows[i].PriceScaleRenderer.GetPreferredWidth(MainCashItemSeries?.settings, gr, Instrument);

                if (w < nw)
                {
                    w = nw;
                }

                if (i > 0)
                {
                    int maxDigits = -1;

                    for (int j = 0; j < windowsContainer.Windows[i].IndicatorStorageRenderer.Indicators.Count; j++)
                    {
                        ChartIndicatorRenderer driver = windowsContainer.Windows[i].IndicatorStorageRenderer.Indicators[j];
                        if (driver != null && driver.Indicator != null && driver.Indicator.Digits !=-1 && driver.Indicator.Digits < 8)
                        {
                            if (driver.Indicator.Digits > maxDigits)
                            {
                                maxDigits = driver.Indicator.Digits;
                            }
                        }
                    }
                }
            }
            int calcWidth = (int)Math.Ceiling(w / 5d) * 5;

            res.PreferredWidthScales = !ShowPriceScale ? 0 : calcWidth > 46 ? calcWidth : 46;

            if (ShowPriceScale)
            {
                // Derived charts can widen the scale further by overriding this method.
                PriceScaleWidthCalculations(res, gr);
            }

            if (Overlays.Count > 0)
            {
                w = 0;
                foreach (var overlay in Overlays)
                {
                    if (overlay.SeparateScale && overlay.IsValid && overlay.Allowed)
                    {
                        int nw = overlay.GetPreferredPriceScaleWidth(gr);
                        if (w < nw)
                            w = nw;
                    }
                }
                calcWidth = (int)Math.Ceiling(w / 5d) * 5;

                // A zero width means no valid, allowed overlay with a separate scale, and it is
                // left at zero rather than raised to 46.
                res.PreferredWidthScalesLeft = calcWidth > 46 || calcWidth == 0 ? calcWidth : 46;
                res.HasOverlays = res.PreferredWidthScalesLeft > 0;

                if (res.HasOverlays)
                {
                    // When a left scale exists, both scales take the larger of the two widths so
                    // the sides match.
                    res.PreferredWidthScalesLeft = res.PreferredWidthScales = Math.Max(res.PreferredWidthScales, res.PreferredWidthScalesLeft);
                }
            }
            else
            {
                res.HasOverlays = false;
            }

            return res;
        }

        protected virtual void PriceScaleWidthCalculations(ChartPriceScaleLayoutInfo res, Graphics gr)
        {
            // While the time statistic renderer is visible, the scale widens to fit its header.
            if(VolumeAnalysisRenderersSet.TimeStatisticRenderer != null && VolumeAnalysisRenderersSet.TimeStatisticRenderer.Visible)
            {
                res.PreferredWidthScales = Math.Max(res.PreferredWidthScales, VolumeAnalysisRenderersSet.TimeStatisticRenderer.GetPreferredHederWidth(gr));
            }
        }

        /// <summary>
        /// Paints one frame. It returns without drawing while DisablePainting is set, when there is
        /// no main price renderer, or when the bounds are empty. Otherwise it fills the background,
        /// then, if a real symbol is loaded, syncs sub-windows and overlays to the main window and
        /// caches screen data before base drawing. Exceptions are logged so one bad frame does not
        /// escape the draw call.
        /// </summary>
        protected override void DrawBitmap(Graphics gr)
        {
            try
            {
                if (DisablePainting)
                    return;

                // Reads the field once into a local, so the null check and later use see the same
                // instance.
                var mainPriceRenderer = this.mainPriceRenderer;
                if (mainPriceRenderer == null)
                    return;

                var rc = new Rectangle(new Point(0, 0), Bounds.Size);
                if (rc.Width == 0 || rc.Height == 0)
                    return;

                // An explicit background brush takes precedence over the top and bottom colors.
                if (backgroundBrush != null)
                    gr.FillRectangle(backgroundBrush, rc);
                else
                {
                    try
                    {
                        var topColor = this.topColor;
                        var bottomColor = this.bottomColor;
                        var useUndependentBackground = false;

                        // An empty color falls back to the selected theme's secondary back color,
                        // and then to the first available theme's.
                        if (topColor.IsEmpty)
                        {
                            topColor = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;
                            if (topColor.IsEmpty)
                                topColor = Application.Instance.Themes.AvailableThemes[0].SecondaryBackColor;
                        }
                        else if (topColor.A < 255)
                            useUndependentBackground = true;

                        if (bottomColor.IsEmpty)
                        {
                            bottomColor = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;
                            if (bottomColor.IsEmpty)
                                bottomColor = Application.Instance.Themes.AvailableThemes[0].SecondaryBackColor;
                        }
                        else if (bottomColor.A < 255)
                            useUndependentBackground = true;

                        // A semi-transparent custom color would blend with whatever is already in
                        // the bitmap, so the opaque theme color is painted underneath first; alpha
                        // is forced to 255 if the theme color is itself translucent.
                        if (useUndependentBackground)
                        {
                            var bgColor = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;
                            if (bgColor.A < 255)
                                bgColor = Color.FromArgb(255, bgColor.R, bgColor.G, bgColor.B);
                            gr.FillRectangle(new SolidBrush(bgColor), rc);
                        }

                        Brush brush = null;
                        if (topColor != bottomColor)
                        {
                            // An angle of 90 degrees runs the gradient from top to bottom of the
                            // rectangle.
                            brush = new LinearGradientBrush(rc, topColor, bottomColor, 90.0f);
                        }
                        else
                        {
                            brush = new SolidBrush(topColor);
                        }

                        gr.FillRectangle(brush, rc);
                    }
                    catch (Exception ex)
                    {
                        Core.Instance.Loggers.Log(ex);
                    }
                }

                var series = mainPriceRenderer.Series as ChartCashItemSeries;

                // Screen data is only synchronized and cached for a symbol whose state is not
                // Fake.
                if (series != null && Model.Symbol != null && Model.Symbol.State != BusinessObjectState.Fake)
                {
                    CheckAndSetStickiness();

                    // Starts at 1 because window 0 is the main window; each sub-window copies
                    // MainWindow's i1 and XScale.
                    for (int i = 1; i < windowsContainer.Windows.Count; i++)
                    {
                        windowsContainer.Windows[i].i1 = MainWindow.i1;
                        windowsContainer.Windows[i].XScale = MainWindow.XScale;
                    }

                    // For example, i1 200 and im 50 give i2 151, so CacheScreenData receives the
                    // range 151 to 200.
                    int i2 = (int)(MainWindow.i1 - MainWindow.im) + 1;
                    series.CacheScreenData(i2, MainWindow.i1, Instrument);

                    // A new active overlay is chosen only when there is none or the current one
                    // has no separate scale.
                    if (ActiveOverlay == null || !ActiveOverlay.SeparateScale)
                    {
                        ActiveOverlay = Overlays.FirstOrDefault(x => x.SeparateScale && x.MainPriceRenderer.Visible && x.Window != null && x.Symbol != null && x.Symbol.State == BusinessObjectState.Fake);
                    }
                    if (ActiveOverlay != null)
                    {
                        foreach (var overlay in Overlays)
                        {
                            if (overlay != ActiveOverlay && overlay.IsValid && overlay.SeparateScale)
                            {
                                overlay.SynchronizeWith(ActiveOverlay);
                            }
                        }
                    }
                    // The main window's left scale is hidden whenever an overlay is active.
                    MainWindow.LeftPriceScaleRenderer.Visible = ActiveOverlay == null;

                    foreach (var overlay in Overlays)
                    {
                        if (overlay.IsValid)
                        {
                            overlay.Window.XScale = MainWindow.XScale;
                            // Of all overlays, only the active one with a separate scale shows its
                            // price scale.
                            overlay.PriceScaleRenderer.Visible = ActiveOverlay == overlay && ActiveOverlay.SeparateScale;
                            overlay.CacheScreenData(i2, MainWindow.i1);
                        }
                    }
                }

                base.DrawBitmap(gr);

                // Status lines and labels are drawn only when the chart holds correct data.
                if (!HasCorrectData)
                    return;

                // When time and sales status is requested, a scale-axis line is drawn along the
                // right edge.
                if (CallShowTimeSalesStatusRequested())
                    gr.DrawLine(priceScaleRendererSettings.scaleAxisPen, Bounds.Width - 1, 0, Bounds.Width - 1, Bounds.Height);

                DrawStatuses(gr);
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }

        /// <summary>
        /// positionIndex selects the slot passed to GetStatusRect for the label. Errors are logged
        /// so a failed label does not break the frame.
        /// </summary>
        protected virtual void DrawKeyBoardTradingStatus(Graphics gr, int positionIndex = 0)
        {
            try
            {
                var rc = GetStatusRect(keyboardTradingIsActiveStr, gr, positionIndex);
                DrawKeyBoardTradingStatusLabel(gr, rc, keyboardTradingIsActiveStr);
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }
    }
}
