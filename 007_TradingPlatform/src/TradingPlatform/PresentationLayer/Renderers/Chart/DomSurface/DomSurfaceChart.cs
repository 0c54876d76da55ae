/*
 * Shows a depth-of-market surface over time. The chart forces a bid-based history type and manual
 * price scaling, and attaches a market depth renderer to the windows container. It also wires
 * handlers to the DOM surface cash item it creates, covering level-2 initialization, history load,
 * history expansion and item cuts. Each tick advances the depth renderer and may re-center the
 * price range on the latest bid/ask or last price, animating the shift on a background task that
 * is cancelled when a newer one starts. During drawing it finds its child renderers in the main
 * window, applies a pending aggregation request, and picks a time-scale format from the visible
 * span.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart.DomSurface
{
    using System;
    using System.Collections.Generic;
    using System.Drawing;
    using System.Linq;
    using System.Threading;
    using System.Threading.Tasks;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Native;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Renderers.Chart.Extensions;
    using TradingPlatform.PresentationLayer.Renderers.LadderView;

    public class DomSurfaceChart : Chart
    {
        /// <summary>
        /// Raised after the ShowOrderBook setter has changed visibility and relaid out the windows.
        /// </summary>
        public Action ShowOrderBookChanged;

        private bool autoCenter;
        /// <summary>
        /// Set by OnCashItemCut when the scroll position had to be clamped; ProcessAutoCenter
        /// consumes it once and re-centers even if AutoCenter is off or the mouse is dragging.
        /// </summary>
        private bool forceAutoCenter;
        /// <summary>
        /// -1 means no pending request; DrawBitmap applies any other value once and resets it to
        /// -1.
        /// </summary>
        private int requestedAggregation = -1;

        /// <summary>
        /// Created in the constructor and also registered with the windows container; it owns the
        /// settings exposed through DomSurfaceSettings and the visibility exposed through
        /// ShowOrderBook.
        /// </summary>
        private readonly DomSurfaceMarketDepthDataRenderer marketDepthDataRenderer;

        /// <summary>
        /// These stay null until DrawBitmap finds matching renderers in MainWindow.Renderers; each
        /// lookup is repeated only while the field is still null.
        /// </summary>
        private DomSurfaceRenderer domSurfaceRenderer;
        private DomSurfaceTradesRenderer domSurfaceTradesRenderer;
        private DomSurfaceVolumeRenderer domSurfaceVolumeRenderer;

        private double barWidth;
        /// <summary>
        /// The historical data count recorded at the last i1 adjustment, so HistoryExpanded shifts
        /// the view at most once per count value.
        /// </summary>
        private int index = -1;
        /// <summary>
        /// Token source for the running smooth-scroll animation; it is cancelled and replaced
        /// before each new animation and on dispose.
        /// </summary>
        private CancellationTokenSource enabledChangedCancellationTokenSource;

        public override bool HasCorrectData
        {
            get
            {
                var hasCorrectData = base.HasCorrectData;

                // A fake instrument marks the data as incorrect even when the base check passes.
                if (hasCorrectData && this.Instrument?.State == BusinessObjectState.Fake)
                {
                    hasCorrectData = false;
                }

                return hasCorrectData;
            }
        }

        /// <summary>
        /// This is also true when the trades renderer or its settings are null, since null never
        /// equals TimeSpan.Zero; only an explicit zero history depth disallows refresh.
        /// </summary>
        public override bool IsRefreshAllowed => this.domSurfaceTradesRenderer?.TradesOrderFlowRendererSettings?.HistoryDepth != TimeSpan.Zero;

        public bool ShowOrderBook
        {
            get => marketDepthDataRenderer.Visible;

            set
            {
                marketDepthDataRenderer.Visible = value;
                // Relayout runs after the visibility change so the container works from the new
                // state, and only then are listeners notified.
                windowsContainer.LayoutWindows();
                this.ShowOrderBookChanged?.Invoke();
            }
        }

        public bool AutoCenter
        {
            get => this.autoCenter;

            set => this.autoCenter = value;
        }

        private bool ForceAutoCenter
        {
            get => this.forceAutoCenter;

            set => this.forceAutoCenter = value;
        }

        public int RequestedAggregation
        {
            get => this.requestedAggregation;
            set => this.requestedAggregation = value;
        }

        public DomSurfaceSettings DomSurfaceSettings
        {
            // The settings live on the market depth renderer, so replacing them here replaces what
            // that renderer draws with.
            get => this.marketDepthDataRenderer.OrderFlowRendererSettings;
            set => this.marketDepthDataRenderer.OrderFlowRendererSettings = value;
        }

        public DomSurfaceChart(INativeWindow window, IGetOrderParameters getOrderParametersObject, IFormattedValueProvider formattedValueProvider) : base(window, getOrderParametersObject, formattedValueProvider)
        {
            // The right margin is 5 percent of the chart width.
            MarginRightMeasurement = ChartMarginMeasurement.Percentage;
            MarginRight = 5;
            this.AutoCenter = true;

            // DomSurfaceChartModel also restores ByBid whenever the history type relation is
            // updated.
            this.Model.ChartHistoryType = ChartHistoryType.ByBid;

            this.mainPriceRenderer.DrawOutlineUnderBidAskLine = true;

            // The price renderer is kept out of autoscale and the scale is set to manual, so the
            // vertical range comes from AutoFit and ProcessAutoCenter instead.
            this.mainPriceRenderer.UseInAutoScale = false;

            this.SymbolDescOnChartRenderer.Visible = false;

            this.MainWindow.PriceScaleRenderer.EnableAutoManualScaleSwitcher = false;
            this.MainWindow.ScaleBehavior = ChartWindowScaleBehavior.Manual;

            // The renderer must exist before it is handed to the container; the cast relies on
            // InitializeWindowsContainer returning a DomSurfaceChartWindowsContainer, which the
            // override below does.
            this.marketDepthDataRenderer = new DomSurfaceMarketDepthDataRenderer(this);

            ((DomSurfaceChartWindowsContainer)this.windowsContainer).MarketDepthDataRenderer = this.marketDepthDataRenderer;
            ((DomSurfaceChartWindowsContainer)this.windowsContainer).Renderers.Add(this.marketDepthDataRenderer);

            this.windowsContainer.timeScaleRenderer.GetFormatedTickScale = Core.Instance.TimeUtils.GetFormatedLongTime;

            this.VolumeAnalysisRenderersSet.LeftProfileRenderer.WidthPercent = 10;
            this.VolumeAnalysisRenderersSet.LeftProfileRenderer.DrawShadow = false;

            // The tooltip has no timeout and is shown while ShowSpinnerOnHistory reports that
            // history is loading.
            this.TradingTooltips.Add(new TradingTooltip(this.ShowSpinnerOnHistory){ Text = loc.dom_expanding_history_label, Duration = Timeout.InfiniteTimeSpan });

            // All five VWAP renderers use a Last-based tick aggregation whatever the chart's own
            // aggregation is.
            this.VolumeAnalysisRenderersSet.VwapRenderer1.CustomHistoryAggregation = new HistoryAggregationTick(HistoryType.Last);
            this.VolumeAnalysisRenderersSet.VwapRenderer2.CustomHistoryAggregation = new HistoryAggregationTick(HistoryType.Last);
            this.VolumeAnalysisRenderersSet.VwapRenderer3.CustomHistoryAggregation = new HistoryAggregationTick(HistoryType.Last);
            this.VolumeAnalysisRenderersSet.VwapRenderer4.CustomHistoryAggregation = new HistoryAggregationTick(HistoryType.Last);
            this.VolumeAnalysisRenderersSet.VwapRenderer5.CustomHistoryAggregation = new HistoryAggregationTick(HistoryType.Last);

            // Unsubscribed in Dispose.
            this.AllLoadingFinished += this.OnAllLoadingFinished;
        }

        /// <summary>
        /// A snapshot for the info window: the hover X value is truncated to long, and the hovered
        /// fields are null until DrawBitmap has found the matching renderers.
        /// </summary>
        public DomSurfaceInfoItem GetInfoItem() =>
            new()
            {
                HoverWindowXValue = (long)this.HoverWindowXValue,
                HoverWindowYValue = this.HoverWindowYValue,
                HoveredSize = this.domSurfaceRenderer?.HoveredSize,
                HistoryItems = this.domSurfaceTradesRenderer?.HoveredItems.ToArray(),
            };

        /// <summary>
        /// HistoryLoaded handler; indices are recalculated first so the VWAP renderers and the left
        /// profile reload against the new history before the redraw.
        /// </summary>
        private void VwapRecalculates()
        {
            this.MainCashItemSeries?.RecalculateIndices();

            this.VolumeAnalysisRenderersSet.VwapRenderer1.LoadData(false);
            this.VolumeAnalysisRenderersSet.VwapRenderer2.LoadData(false);
            this.VolumeAnalysisRenderersSet.VwapRenderer3.LoadData(false);
            this.VolumeAnalysisRenderersSet.VwapRenderer4.LoadData(false);
            this.VolumeAnalysisRenderersSet.VwapRenderer5.LoadData(false);

            this.VolumeAnalysisRenderersSet.LeftProfileRenderer.Reload(true);

            this.RedrawBuffer();
        }

        public override void OnRefreshChartCommand(bool reload = false)
        {
            // Only DOM surface historical data can be refreshed; any other data is ignored.
            if (this.cashItem?.historicalData is not DomSurfaceHistoricalData domSurfaceHistoricalData)
            {
                return;
            }

            domSurfaceHistoricalData.Reload(reload);
        }

        /// <summary>
        /// The view moves only while it is past the last bar. Each new count value moves i1 forward
        /// by one so the view follows incoming data, and the index check stops a repeat for the
        /// same count.
        /// </summary>
        private void HistoryExpanded(CashItem arg1, int arg2, int arg3)
        {
            if (!IsLastBarVisible || index == arg1.historicalData.Count)
            {
                return;
            }

            MainWindow.i1++;
            this.index = arg1.historicalData.Count;
        }

        /// <summary>
        /// Items removed from the cash item shift the view left by count. For example, with i1 =
        /// 500, im = 100 and count = 450, i1 would become 50, so it is clamped to 100 and a forced
        /// re-center is requested. Nothing happens when the chart is at its beginning.
        /// </summary>
        private void OnCashItemCut(int count)
        {
            if (IsAtTheBegin)
            {
                return;
            }

            try
            {
                var autoCenter = false;

                int i1 = MainWindow.i1 - count;

                if (i1 < MainWindow.im)
                {
                    autoCenter = true;
                    i1 = (int)MainWindow.im;
                }

                MainWindow.i1 = i1;
                index = this.cashItem.historicalData.Count;

                if (MouseState == ChartMouseState.Moving)
                {
                    // While dragging, the drag origin is shifted by the same amount so the pan
                    // stays aligned with the moved data.
                    this.lastMouseDownI1 -= count;
                }

                if (autoCenter)
                {
                    ForceAutoCenter = true;
                }
            }
            catch (Exception exception)
            {
                // Errors are logged instead of propagating into the cash item that raised the
                // event.
                Core.Instance.Loggers.Log(exception);
            }
        }

        private void OnLevel2DataInitialized()
        {
            // Once level-2 data is ready the price range is fitted and the chart redrawn.
            MainWindow.AutoFit(false);
            RedrawBuffer();
        }

        protected override CashItem CashItemFactory()
        {
            // Subscribes the chart to each new cash item's events before the base chart receives
            // the item.
            var item = new DomSurfaceCashItem();
            item.Level2DataInitialized += this.OnLevel2DataInitialized;
            item.HistoryLoaded += this.VwapRecalculates;
            item.HistoryExpanded += this.HistoryExpanded;
            item.ItemsCutted += this.OnCashItemCut;
            return item;
        }

        protected override ChartWindow ChartWindowFactory(ChartPriceScaleRenderer priceScaleRender, ChartPriceScaleRenderer leftPriceScaleRender) => new DomSurfaceChartWindow(priceScaleRender, leftPriceScaleRender)
        {
            DomSurfaceChart = this,
        };

        protected override InfoWindowRenderer CreateInfoWindowRenderer() => new DomSurfaceInfoWindowRenderer(this, MainWindow);

        protected override ChartSpreadRenderer InitializeSpreadRenderer() => new DomSurfaceChartSpreadRenderer(this);

        protected override ChartMvcModel CreateMvcModel() => new DomSurfaceChartModel();

        protected override void ValidateAutoScaleOnAggregationChanged()
        {
            if (MainWindow != null)
            {
                // Aggregation changes keep the manual scale instead of the base autoscale
                // handling.
                MainWindow.ScaleBehavior = ChartWindowScaleBehavior.Manual;
            }
        }

        protected override ChartWindowsContainerBase InitializeWindowsContainer() => new DomSurfaceChartWindowsContainer(this, new ChartTimeScaleRenderer(this, this.timeScaleRendererSettings));

        public override ChartOverlay InitializeChartOverlay(Symbol symbol)
        {
            // Overlays are fixed to trade history on the main scale, with scale-type and marker
            // configuration disabled and ByTrades as the only history choice.
            var overlay = new DomSurfaceOverlay(this, this.ChartHistoryType);

            if (symbol != null)
            {
                overlay.Symbol = symbol;
            }

            overlay.HistoryType = ChartHistoryType.ByTrades;

            overlay.SeparateScale = false;

            overlay.MainPriceRenderer.LineTickLastPen.Color = Application.Instance.Themes.SelectedTheme.ActiveTextColor;
            overlay.AllowScaleTypeConfiguration = overlay.AllowShowMarkerConfiguration = false;

            overlay.CustomHistoryTypes = new List<ChartHistoryType> { ChartHistoryType.ByTrades };

            return overlay;
        }

        public override HistoryRequestParameters PrepareHistoryRequestForOverlay(ChartOverlay overlay, bool forceReload, CancellationToken cancellation)
        {
            var parameters = base.PrepareHistoryRequestForOverlay(overlay, forceReload, cancellation);

            var utcNow = Core.Instance.TimeUtils.DateTimeUtcNow;

            // History starts one DOM surface history depth before now; for example, a 30-minute
            // depth requests from 30 minutes ago. TotalMinutes keeps fractional minutes.
            parameters.FromTime = utcNow.AddMinutes(-this.DomSurfaceSettings.HistoryDepth.TotalMinutes);

            return parameters;
        }

        public override bool ProcessMouseWheel(NativeMouseEventArgs e)
        {
            // Alt with the wheel scales the main window's price axis; any other wheel input goes
            // to the base chart.
            if (ModifierKeys.ModifierKeys == NativeModifierKeys.Alt)
            {
                this.ScaleWindowByMouseWheel(MainWindow, e.Delta);
                return true;
            }

            return base.ProcessMouseWheel(e);
        }

        public override void ProcessKeyDown(NativeKeyEventArgs keyData)
        {
            switch (keyData.Key)
            {
                case NativeKey.Add:
                case NativeKey.OemPlus:
                    this.CommandProcessor.ExecuteCommand(new Commands.General.ZoomInChartCommand(this, false));
                    keyData.Handled = true;
                    RedrawBuffer();
                    break;

                case NativeKey.Subtract:
                case NativeKey.OemMinus:
                    this.CommandProcessor.ExecuteCommand(new Commands.General.ZoomOutChartCommand(this, false));
                    keyData.Handled = true;
                    RedrawBuffer();
                    break;

                case NativeKey.Left:
                case NativeKey.Right:
                    var i1 = MainWindow.i1;
                    // Left and Right scroll by a twentieth of im, rounded; for example, im = 200
                    // moves 10 bars.
                    var chartBarOffset = (int)Math.Round(MainWindow.im / 20.0);
                    i1 += keyData.Key == NativeKey.Left ? -chartBarOffset : chartBarOffset;
                    CheckAndSeti1(i1);
                    keyData.Handled = true;
                    RedrawBuffer();
                    break;

                case NativeKey.Up:
                case NativeKey.Down:
                    // Up and Down shift both bounds by a twentieth of the range, keeping its
                    // height; for example, 100..110 moves by 0.5, so Up gives 100.5..110.5.
                    var offset = Math.Abs((MainWindow.FmaxFloatY - MainWindow.FminFloatY) / 20.0);
                    this.MainWindow.FmaxFloatY += (keyData.Key == NativeKey.Up) ? offset : -offset;
                    this.MainWindow.FminFloatY += (keyData.Key == NativeKey.Up) ? offset : -offset;
                    keyData.Handled = true;
                    RedrawBuffer();
                    break;

                case NativeKey.Space:
                    this.ToBegin();
                    keyData.Handled = true;
                    break;
                default:
                    base.ProcessKeyDown(keyData);
                    break;
            }
        }

        public override void TickAsync()
        {
            // Order: the base tick, then the depth renderer, then the auto-center check that reads
            // the updated view.
            base.TickAsync();
            this.marketDepthDataRenderer?.TickAsync();
            this.ProcessAutoCenter();
        }

        protected override void DrawBitmap(Graphics gr)
        {
            if (this.domSurfaceRenderer == null)
            {
                this.domSurfaceRenderer = (DomSurfaceRenderer)MainWindow.Renderers.FirstOrDefault(a => a is DomSurfaceRenderer);
            }

            if (this.domSurfaceTradesRenderer == null)
            {
                this.domSurfaceTradesRenderer = (DomSurfaceTradesRenderer)MainWindow.Renderers.FirstOrDefault(a => a is DomSurfaceTradesRenderer);
            }

            if (this.domSurfaceVolumeRenderer == null)
            {
                this.domSurfaceVolumeRenderer = (DomSurfaceVolumeRenderer)MainWindow.Renderers.FirstOrDefault(a => a is DomSurfaceVolumeRenderer);
            }

            // Price line visibility, the spread indicator style and the bid/ask pen colors are
            // copied from the settings on every draw, so setting changes show on the next frame;
            // the up pen takes the bid color and the down pen the ask color.
            if (this.mainPriceRenderer != null &&
                this.marketDepthDataRenderer is { OrderFlowRendererSettings: not null })
            {
                this.mainPriceRenderer.Visible = this.marketDepthDataRenderer.OrderFlowRendererSettings.ShowBidAskLine;
                this.ChartSpreadRenderer.PriceIndicatorDrawingType = this.marketDepthDataRenderer.OrderFlowRendererSettings.ShowBidAskLine ? ChartPriceIndicatorType.Filled : ChartPriceIndicatorType.Simple;
                this.mainPriceRenderer.wickUpBorderColorPen.Color = this.marketDepthDataRenderer.OrderFlowRendererSettings.BidLineColor.Color;
                this.mainPriceRenderer.wickDownBorderColorPen.Color = this.marketDepthDataRenderer.OrderFlowRendererSettings.AskLineColor.Color;
            }

            // The time at the current i1 is captured before re-aggregating. After a full index
            // recalculation, i1 is moved to the interval holding that time. If i1 had no index,
            // the view sticks to the end instead.
            if (RequestedAggregation != -1)
            {
                var aggregation = RequestedAggregation;

                RequestedAggregation = -1;

                var key = this.MainCashItemSeries.GetIndex(MainWindow.i1);
                var currentTime = this.MainCashItemSeries.FindTimeExactly(MainWindow.i1);

                ((DomSurfaceHistoricalData)this.MainCashItemSeries.CashItem.historicalData).Aggregate(aggregation, false);
                ((DomSurfaceCashItemSeries)this.MainCashItemSeries).FullRecalculateIndices = true;
                this.MainCashItemSeries.RecalculateIndices();

                if (key != -1)
                {
                    if (currentTime > 0)
                    {
                        var interval = (int)Math.Round(this.MainCashItemSeries.FindIntervalExactly(currentTime, null));

                        if (interval != -1)
                        {
                            MainWindow.i1 = interval;
                        }
                    }
                }
                else
                {
                    MainWindow.StickToEnd = true;
                }
            }

            // The default format includes milliseconds. With more than 100 points on screen, a
            // span over an hour switches to short time and a span over a minute to long time; for
            // example, 200 points over 90 minutes use short time.
            Func<DateTime, string> gettingFormattedTime = Core.Instance.TimeUtils.GetFormatedLongTimeWithMilliseconds;

            if (this.MainCashItemSeries?.ChartScreenData is { } data)
            {
                var chartScreenData = this.MainCashItemSeries.ChartScreenData;

                if (data.Count > 100)
                {
                    var last = chartScreenData[chartScreenData.Count - 1];
                    var first = chartScreenData[0];
                    // Item times are read as ticks, hence the TimeSpan built from their
                    // difference.
                    var span = new TimeSpan(last.Time - first.Time);

                    if (span.TotalHours > 1)
                    {
                        gettingFormattedTime = Core.Instance.TimeUtils.GetFormatedShortTime;
                    }
                    else if (span.TotalMinutes > 1)
                    {
                        gettingFormattedTime = Core.Instance.TimeUtils.GetFormatedLongTime;
                    }
                }
            }

            this.windowsContainer.timeScaleRenderer.GetFormatedTickScale = gettingFormattedTime;

            base.DrawBitmap(gr);
        }

        public override void ProcessMouseLeave(NativeMouseEventArgs e)
        {
            base.ProcessMouseLeave(e);
            this.RedrawBuffer();
        }

        /// <summary>
        /// True only when i1 is past the series count, which is the state in which auto-center and
        /// history-following apply.
        /// </summary>
        private bool IsLastBarVisible => this.MainCashItemSeries != null && MainWindow.i1 > this.MainCashItemSeries.Count;

        public override void Dispose()
        {
            this.marketDepthDataRenderer.Dispose();
            this.domSurfaceRenderer?.Dispose();
            this.domSurfaceTradesRenderer?.Dispose();
            this.domSurfaceVolumeRenderer?.Dispose();

            // Cancels any running animation; this also leaves a fresh token source in the field.
            DisposeCancellationTokenSource();

            this.AllLoadingFinished -= this.OnAllLoadingFinished;

            base.Dispose();
        }

        protected override ChartCashItemSeries ChartCashItemSeriesFactory(CashItem newCashItem, object token, bool forceReload) => new DomSurfaceCashItemSeries(this, newCashItem, Model.HistoryFrom, Model.HistoryTo, this.cashItemSeriesSettings, Model.RangeMode, true, token, forceReload);

        protected override List<NativeMenuItem> GetDefaultChartMenu()
        {
            List<NativeMenuItem> lines = base.GetDefaultChartMenu();
            // Looks for the View menu by its tag; if it is missing, FindIndex returns -1 and index
            // 0 is used instead.
            var index = Math.Max(0, lines.FindIndex(item => item.Tag?.ToString() == StandardLocKeys.View));
            lines[index].Items.Add(new Commands.General.View.ShowOrderBookChartCommand(this).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Classic, null));

            // Checked states are read from the volume renderer when the menu is built, so they
            // show the state at that moment.
            var volumeTypes = new List<NativeMenuItem> {
                new() {
                    Text = loc.show,
                    IsCheckable = true,
                    Checked = this.domSurfaceVolumeRenderer.Visible,
                    Action = OnShowVolumeCommand
                },
                new NativeMenuSeparator(),
                new() {
                    Text = loc._(loc.combined, null, loc.style),
                    IsCheckable = true,
                    Checked = this.domSurfaceVolumeRenderer.VolumeDrawMode == DomSurfaceVolumeRendererVolumeDrawMode.Combined,
                    Action = OnCombinedVolumeCommand
                },
                new() {
                    Text = loc._(loc.overlay, null, loc.style),
                    IsCheckable = true,
                    Checked = this.domSurfaceVolumeRenderer.VolumeDrawMode == DomSurfaceVolumeRendererVolumeDrawMode.Overlay,
                    Action = OnOverlayVolumeCommand
                },
                new() {
                    Text = loc._(loc.mirror, null, loc.style),
                    IsCheckable = true,
                    Checked = this.domSurfaceVolumeRenderer.VolumeDrawMode == DomSurfaceVolumeRendererVolumeDrawMode.Mirror,
                    Action = OnMirrorVolumeCommand
                },
                new()
                {
                    Text = loc._(loc.delta, null, loc.style),
                    IsCheckable = true,
                    Checked = this.domSurfaceVolumeRenderer.VolumeDrawMode == DomSurfaceVolumeRendererVolumeDrawMode.Delta,
                    Action = OnDeltaVolumeCommand
                }
            };

            // Inserted at the View entry's index, which places the Volume submenu just before
            // View.
            lines.Insert(index, new() { Text = loc.volume, Items = volumeTypes });

            return lines;
        }

        protected override void CorrectPlateRenderers()
        {
            base.CorrectPlateRenderers();

            var plate = MainWindow.GetMainThreadRenderer<ChartPlateRenderer>();

            if (plate != null)
            {
                // Reserves 25 units of top padding on the plate renderer.
                plate.TopPadding = 25;
            }
        }

        /// <summary>
        /// A forced request skips every check. Otherwise re-centering needs AutoCenter on, the view
        /// past the last bar and no drag in progress. It then runs only if the shown bid/ask or
        /// last price lies outside the visible range. The fitted max is used as the animation's
        /// target for FmaxFloatY.
        /// </summary>
        private void ProcessAutoCenter()
        {
            double offsetPos;
            var centerToLast = false;

            if (this.ForceAutoCenter)
            {
                this.ForceAutoCenter = false;
                centerToLast = true;
            }
            else
            {
                if (!this.AutoCenter || !IsLastBarVisible || MouseState == ChartMouseState.Moving)
                {
                    return;
                }

                if (this.marketDepthDataRenderer != null && this.marketDepthDataRenderer.OrderFlowRendererSettings.ShowBidAskLine)
                {
                    if (Model.Symbol.Bid < MainWindow.FminFloatY || Model.Symbol.Ask > MainWindow.FmaxFloatY)
                    {
                        centerToLast = true;
                    }
                }

                if (!centerToLast && this.marketDepthDataRenderer != null && this.marketDepthDataRenderer.OrderFlowRendererSettings.ShowLastLine)
                {
                    if (Model.Symbol.Last < MainWindow.FminFloatY || Model.Symbol.Last > MainWindow.FmaxFloatY)
                    {
                        centerToLast = true;
                    }
                }
            }

            if (centerToLast)
            {
                if (this.CalculateAutoFit(out _, out offsetPos))
                {
                    // Cancels any running animation and creates a new token source before starting
                    // the next one.
                    DisposeCancellationTokenSource();
                    Task.Factory.StartNew(() => this.SmoothScaleByOffsetPos(MainWindow.FmaxFloatY, offsetPos, this.enabledChangedCancellationTokenSource.Token));
                }

                // The redraw happens even when no fit could be calculated.
                RedrawBuffer();
            }
        }

        /// <summary>
        /// Despite the name, this always leaves a fresh, uncancelled source in the field.
        /// </summary>
        private void DisposeCancellationTokenSource()
        {
            if (this.enabledChangedCancellationTokenSource != null)
            {
                this.enabledChangedCancellationTokenSource.Cancel();
                this.enabledChangedCancellationTokenSource.Dispose();
            }

            this.enabledChangedCancellationTokenSource = new CancellationTokenSource();
        }

        /// <summary>
        /// Returns false with 0..1 when there is no history, no screen data or no DOM surface item.
        /// Otherwise it scans backward from the newest screen item to the first
        /// DomSurfaceHistoryItem and fits around its prices.
        /// </summary>
        public bool CalculateAutoFit(out double min, out double max)
        {
            if (this.MainCashItemSeries?.CashItem?.historicalData == null || this.MainCashItemSeries.CashItem.historicalData.Count < 1 || this.MainCashItemSeries.ChartScreenData.Count == 0)
            {
                min = 0;
                max = 1;

                return false;
            }

            var i = this.MainCashItemSeries.ChartScreenData.Count - 1;
            DomSurfaceHistoryItem item;

            do
            {
                item = this.MainCashItemSeries.ChartScreenData[i].HistoryItem as DomSurfaceHistoryItem;
                i--;
            } while (item == null && i >= 0);

            if (item != null)
            {
                var symbol = this.MainCashItemSeries.CashItem.historicalData.Symbol;
                var useLastPrice = this.marketDepthDataRenderer is { OrderFlowRendererSettings.ShowBidAskLine: false, OrderFlowRendererSettings.ShowLastLine: true };
                var currentOffsetPos = (MainWindow.FmaxFloatY + MainWindow.FminFloatY) / 2;

                // A zero bound is treated as an uninitialized range, so a fresh range is built
                // around bid and ask.
                if (MainWindow.FminFloatY == 0.0d || MainWindow.FmaxFloatY == 0.0d)
                {
                    // Integer division: half the number of 20-pixel rows. For example, a height of
                    // 400 gives 10, so bid 100, ask 100.5 and tick 0.25 give 97.5..103.
                    var visibleLines = MainWindow.ClientRectangle.Height / 20 / 2;
                    var bid = item.Bid;
                    var ask = item.Ask;
                    if (double.IsNaN(bid) && double.IsNaN(ask))
                    {
                        // Where one side is missing it is placed one tick from the other; when
                        // both are missing, zero is used.
                        bid = ask = 0d;
                    }
                    else if (double.IsNaN(bid))
                    {
                        bid = ask - symbol.TickSize;
                    }
                    else if (double.IsNaN(ask))
                    {
                        ask = bid + symbol.TickSize;
                    }

                    min = bid - visibleLines * Model.CurrentSymbolTickSize;
                    max = ask + visibleLines * Model.CurrentSymbolTickSize;
                }
                else
                {
                    // The range keeps its height and its center moves to the price. The last price
                    // is used when only the last line is shown, otherwise the bid/ask midpoint or
                    // whichever side exists. When both sides are missing the delta is zero.
                    double price;
                    if (useLastPrice && !double.IsNaN(symbol.Last))
                    {
                        price = symbol.Last;
                    }
                    else if (double.IsNaN(item.Bid) && double.IsNaN(item.Ask))
                    {
                        price = currentOffsetPos;
                    }
                    else if (double.IsNaN(item.Bid))
                    {
                        price = item.Ask;
                    }
                    else if (double.IsNaN(item.Ask))
                    {
                        price = item.Bid;
                    }
                    else
                    {
                        price = (item.Ask + item.Bid) / 2.0;
                    }

                    var delta = price - currentOffsetPos;

                    // For example, range 90..110 has center 100; a midpoint of 105 gives 95..115.
                    min = MainWindow.FminFloatY + delta;
                    max = MainWindow.FmaxFloatY + delta;
                }
            }
            else
            {
                min = 0;
                max = 1;

                return false;
            }

            return true;
        }

        private void SmoothScaleByOffsetPos(double FmaxFloatY, double offsetPos, CancellationToken cancellationToken)
        {
            // Ten equal steps 40 ms apart move both bounds so that FmaxFloatY ends at the target;
            // for example, 110 to 115 moves 0.5 per step.
            var step = (offsetPos - FmaxFloatY) / 10.0; // 10 it's smooth time in 400 ms

            for (var i = 0; i < 10; i++)
            {
                MainWindow.FmaxFloatY += step;
                MainWindow.FminFloatY += step;

                this.RedrawBuffer();

                Thread.Sleep(40);

                // Cancellation is checked after each step, so a cancelled animation still applies
                // the step in progress.
                if (cancellationToken.IsCancellationRequested)
                {
                    return;
                }
            }
        }

        private void OnAllLoadingFinished()
        {
            // Zeroing both bounds clears the old range before AutoFit; CalculateAutoFit also reads
            // zero bounds as uninitialized.
            MainWindow.FmaxFloatY = 0;
            MainWindow.FminFloatY = 0;

            MainWindow.AutoFit(false);
        }

        private bool ShowSpinnerOnHistory() => this.cashItem?.historicalData is DomSurfaceHistoricalData { IsHistoryLoadingNow: true };

        // Commands

        private void OnShowVolumeCommand(NativeMenuItem item) => this.domSurfaceVolumeRenderer.Visible = !this.domSurfaceVolumeRenderer.Visible;

        /// <summary>
        /// Each style item sets one draw mode on the volume renderer; the Show item toggles its
        /// visibility.
        /// </summary>
        private void OnCombinedVolumeCommand(NativeMenuItem item) => this.domSurfaceVolumeRenderer.VolumeDrawMode = DomSurfaceVolumeRendererVolumeDrawMode.Combined;

        private void OnOverlayVolumeCommand(NativeMenuItem item) => this.domSurfaceVolumeRenderer.VolumeDrawMode = DomSurfaceVolumeRendererVolumeDrawMode.Overlay;

        private void OnMirrorVolumeCommand(NativeMenuItem item) => this.domSurfaceVolumeRenderer.VolumeDrawMode = DomSurfaceVolumeRendererVolumeDrawMode.Mirror;

        private void OnDeltaVolumeCommand(NativeMenuItem item) => this.domSurfaceVolumeRenderer.VolumeDrawMode = DomSurfaceVolumeRendererVolumeDrawMode.Delta;
    }
}
