/*
 * Draws a VWAP over a time range bounded by two vertical anchor lines. Each Draw orders the two
 * points by screen x and, when creating or anchored, pins the right point to the last bar. When a
 * reload or finished move is pending, it snaps the range to bar times and asks the tool's VWAP
 * data cache for history. It then shows a loading label, or renders the VWAP over the visible part
 * of the range and queues price markers. OnFinishCreationTool, ProcessMoveFinish, RequestReload
 * and the tool's reload handler set the pending flags, and the next Draw consumes them. Hit
 * testing uses only horizontal distance to the two anchor lines.
 */
namespace DrawingTools
{
    using System;
    using System.Drawing;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Abstractions;
    using TradingPlatform.PresentationLayer.Helpers;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Renderers.Chart;
    using TradingPlatform.PresentationLayer.Renderers.Chart.DomSurface;
    using TradingPlatform.PresentationLayer.Plugins.VWAPRenderer.Renderer;

    internal class VwapToolView : ToolView
    {
        /// <summary>
        /// Pixels of horizontal distance within which the cursor counts as on an anchor line.
        /// </summary>
        private const int HitTestTolerance = 5;
        private const int NoPointIndex = -1;
        private const string LoadingText = "Loading...";

        /// <summary>
        /// Index (0 or 1) of the point with the smaller screen x; it is recomputed at the start of
        /// every Draw, and rightPointIndex is always the other index.
        /// </summary>
        private int leftPointIndex;
        private VwapDataRenderer vwapRenderer;
        private ChartTools.CustomVwapDataCacheTool vwapTool;

        private Pen borderPen;
        private SolidBrush loadingTextBrush;
        private SolidBrush loadingBackBrush;
        private StringFormat loadingTextFormat;
        private Font loadingFont;

        /// <summary>
        /// Set by RequestReload and creation finish, and cleared with forceReload after the next
        /// reload block in Draw runs.
        /// </summary>
        private bool reloadRequested;
        private bool forceReload;
        /// <summary>
        /// Stays default until first measured in Draw, then is reused for every later frame.
        /// </summary>
        private SizeF loadingTextSize;
        private RectangleF loadingRect;

        /// <summary>
        /// Set by ProcessMoveFinish only when the tool is selected; it makes the next Draw re-snap
        /// both ranges from the point positions.
        /// </summary>
        private bool moveFinished;

        /// <summary>
        /// Result returned by the VWAP renderer on the last successful draw; IsSelectCheck treats
        /// it as a hit.
        /// </summary>
        private bool isHovered;

        private int rightPointIndex = 1;

        public bool IsHovered
        {
            get { return this.isHovered; }
            private set { this.isHovered = value; }
        }

        /// <summary>
        /// User friendly tool name
        /// </summary>
        public override string Title => g.qf.낗냨();

        /// <summary>
        /// Creates new instance
        /// </summary>
        /// <param name="tool">Tools data cache</param>
        public VwapToolView(DataCacheTool tool)
            : base(tool)
        {
            // The constructor reads VWAPSettings and the reload handler from this cast, so the
            // tool passed in must be a CustomVwapDataCacheTool.
            this.vwapTool = tool as ChartTools.CustomVwapDataCacheTool;
            this.vwapRenderer = new VwapDataRenderer(this.vwapTool.VWAPSettings);
            this.loadingTextFormat = new StringFormat
            {
                Alignment = StringAlignment.Center,
                LineAlignment = StringAlignment.Center
            };
            // Reloads raised by the tool are routed to a non-forced reload, handled on the next
            // Draw.
            this.vwapTool.SetReloadHandler(new Action(this.OnReloadRequested));
            // Creates the pen, brushes and font that Draw uses, so it must run before the first
            // Draw.
            this.OnThemeChanged();
        }

        public override void Draw(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param)
        {
            // The visible bar times fall back to the first or last bar of history when the first
            // or last visible screen slot has no history item.
            var series = (ChartCashItemSeries) param.MainPriceRenderer.Series;
            var aggregation = series.CashItem.historicalData.Aggregation;
            var firstVisibleBarTime = series.ChartScreenData[0].HistoryItem?.TimeLeft ?? series.CashItem.historicalData[0, SeekOriginHistory.Begin]!.TimeLeft;
            var lastVisibleBarTime = series.ChartScreenData[^1].HistoryItem?.TimeLeft ?? series.CashItem.historicalData[0, SeekOriginHistory.End]!.TimeLeft;

            // With equal x values, point 0 becomes the left point and point 1 the right point.
            leftPointIndex = screenPoints[0][0] > screenPoints[1][0] ? 1 : 0;
            rightPointIndex = screenPoints[0][0] <= screenPoints[1][0] ? 1 : 0;

            // An unanchored range whose right end is already in the past stops realtime
            // processing.
            if (!this.vwapTool.IsAnchored && this.vwapTool.VwapDataCache.ProcessInRealTime && this.vwapTool.RightRange <= Core.Instance.TimeUtils.DateTimeUtcNow)
            {
                this.vwapTool.VwapDataCache.ProcessInRealTime = false;
            }

            // While creating, or when anchored, the right point sits at the centre of the latest
            // bar at the left point's price. For example, with 1-minute bars and a last bar
            // opening at 10:00, it sits at 10:00:30.
            if (this.Tool.IsCreating || this.vwapTool.IsAnchored)
            {
                var rightRange = series.CashItem.historicalData[0, SeekOriginHistory.End]!.TicksLeft + aggregation.GetPeriod.Ticks / 2;
                this.vwapTool.Points[rightPointIndex][0] = rightRange;
                this.vwapTool.Points[rightPointIndex][1] = this.vwapTool.Points[leftPointIndex][1];
            }

            if (this.reloadRequested || this.moveFinished)
            {
                var needRequestData = true;
                var previousLeftRange = this.vwapTool.LeftRange;
                // After a move, or when no left range exists yet, the range comes from the left
                // point's position. Otherwise the stored LeftRange is re-snapped to its bar, so
                // the point follows the saved time rather than its current x.
                if ((this.moveFinished || this.vwapTool.LeftRange == default))
                {
                    this.vwapTool.LeftRange = this.GetBarTime(ww, series, this.vwapTool.Points[leftPointIndex][0]);
                }
                else
                {
                    this.vwapTool.LeftRange = this.GetBarTime(ww, series, this.vwapTool.LeftRange.Ticks);
                }
                // The left point is then moved to the centre of that bar.
                this.vwapTool.Points[leftPointIndex][0] = this.vwapTool.LeftRange.Ticks + aggregation.GetPeriod.Ticks / 2;

                var historyAggregation = param.EvnorixChart.Model.Aggregation;

                // DOM surface charts base the VWAP on bid/ask tick history instead of the chart's
                // own aggregation.
                if (param != null && param.EvnorixChart is DomSurfaceChart)
                {
                    historyAggregation = new HistoryAggregationTick(HistoryType.BidAsk);
                }

                var requestParameters = new HistoryRequestParameters()
                {
                    ForceReload = this.forceReload,
                    Aggregation = new HistoryAggregationVwap(new()
                    {
                        PriceType = this.vwapTool.VWAPSettings.PriceType,
                        DataType = this.vwapTool.VWAPSettings.DataType,
                        Aggregation = historyAggregation,
                        StdCalculationType = this.vwapTool.VWAPSettings.StandardDeviationCalcualtionType,
                        VwapCalculationType = this.vwapTool.VWAPSettings.VwapCalculationType,
                        RollingPeriod = this.vwapTool.VWAPSettings.VwapRollingPeriod
                    }),
                    FromTime = this.vwapTool.LeftRange,
                    Symbol = param.Symbol
                };

                if (!this.vwapTool.IsAnchored)
                {
                    // A move that keeps the left range and reaches the current time before and
                    // after leaves the loaded data valid, because the cache is still processing in
                    // realtime. A new request is skipped in that case.
                    if (this.moveFinished || this.vwapTool.RightRange == default)
                    {
                        var previousRightRange = this.vwapTool.RightRange;
                        // The right range uses the bar's right-edge time (useLeftTime false).
                        this.vwapTool.RightRange = this.GetBarTime(ww, series, this.vwapTool.Points[rightPointIndex][0], false);
                        if (previousLeftRange == this.vwapTool.LeftRange && previousRightRange >= Core.Instance.TimeUtils.DateTimeUtcNow && this.vwapTool.RightRange >= Core.Instance.TimeUtils.DateTimeUtcNow)
                        {
                            needRequestData = false;
                        }
                    }

                    // The right point is placed at the centre of the bar period that contains
                    // RightRange.
                    var rightRange = this.vwapTool.RightRange.FloorTo(series.CashItem.historicalData.Aggregation.GetPeriod.Duration);
                    this.vwapTool.Points[rightPointIndex][0] = rightRange.Ticks + aggregation.GetPeriod.Ticks / 2;

                    // A right end at or after now leaves ToTime unset and keeps the cache
                    // processing in realtime; otherwise the request is bounded by ToTime and
                    // realtime processing stops.
                    if (this.vwapTool.RightRange >= Core.Instance.TimeUtils.DateTimeUtcNow)
                    {
                        this.vwapTool.VwapDataCache.ProcessInRealTime = true;
                    }
                    else
                    {
                        requestParameters.ToTime = this.vwapTool.RightRange;
                        this.vwapTool.VwapDataCache.ProcessInRealTime = false;
                    }
                }
                else
                {
                    // An anchored VWAP always runs up to now, so it always processes in realtime
                    // and never sets ToTime.
                    this.vwapTool.VwapDataCache.ProcessInRealTime = true;
                }

                if (needRequestData)
                {
                    this.vwapTool.VwapDataCache.RequestData(requestParameters);
                }

                // The flags are cleared even when the request was skipped, so a skipped reload is
                // not retried.
                this.reloadRequested = false;
                this.moveFinished = false;
                this.forceReload = false;
            }

            var screenPointsUpdated = false;
            if (!Locked)
            {
                // While creating, or while a single point is dragged, screen points are recomputed
                // and VWAP drawing is skipped this frame. An anchored tool does this only for its
                // left point, whose right point cannot be dragged.
                if (this.Tool.IsCreating || (this.Tool.IsMovedAny && this.Tool.MovingPoint != NoPointIndex && (!this.vwapTool.IsAnchored || this.Tool.MovingPoint == leftPointIndex)))
                {
                    UpdateScreenPoints(ww, series);
                    screenPointsUpdated = true;
                }
            }

            if (!screenPointsUpdated && this.vwapTool.VwapDataCache.IsLoading)
            {
                // A default size means not yet measured; the label is measured once and padded by
                // 10 px in width and 5 px in height.
                if (this.loadingTextSize == default)
                {
                    this.loadingTextSize = gr.MeasureString(
                        g.qf.냣냗(),
                        this.loadingFont);

                    this.loadingRect.Height = this.loadingTextSize.Height + 5;
                    this.loadingRect.Width = this.loadingTextSize.Width + 10;
                }

                // The label sits 5 px right of the left anchor line and 10 px above the window
                // bottom.
                this.loadingRect.X = this.screenPoints[leftPointIndex][0] + 5;
                this.loadingRect.Y = ww.ClientRectangle.Bottom - 10 - this.loadingTextSize.Height;
                gr.FillRectangle(this.loadingBackBrush, this.loadingRect);
                gr.DrawString(
                    g.qf.냣냗(),
                    this.loadingFont,
                    this.loadingTextBrush,
                    this.loadingRect,
                    this.loadingTextFormat);
            }
            else if (!screenPointsUpdated && this.vwapTool.VwapDataCache.IsLoadedSuccessfully)
            {
                // The drawn span is the overlap of the tool range and the visible bars. For
                // example, visible 09:00–12:00 with range 08:00–10:00 draws 09:00–10:00. An
                // anchored range ends at now before clipping.
                var calculateFrom = firstVisibleBarTime > this.vwapTool.LeftRange ? firstVisibleBarTime : this.vwapTool.LeftRange;
                var calculateTo = this.vwapTool.IsAnchored ? Core.Instance.TimeUtils.DateTimeUtcNow : this.vwapTool.RightRange;

                if (lastVisibleBarTime < calculateTo)
                {
                    calculateTo = lastVisibleBarTime;
                }

                // No overlap returns at once, which also skips the anchor lines drawn at the end
                // of Draw.
                if (calculateTo < firstVisibleBarTime || lastVisibleBarTime < calculateFrom)
                {
                    return;
                }

                // The renderer draws the VWAP and reports whether the cursor is over it; that
                // result drives IsSelectCheck.
                this.IsHovered = this.vwapRenderer.Draw(
                        gr,
                        ww,
                        calculateFrom,
                        calculateTo,
                        this.vwapTool.VwapDataCache,
                        param.EvnorixChart.mainPriceRenderer.cashSettings.ActiveConverter,
                        param.EvnorixChart.BarsWidth,
                        param.CursorPosition,
                        null);

                if (this.vwapRenderer.Settings.ShowPriceMarker || this.vwapRenderer.Settings.ShowDeviationsPriceMarkers)
                {
                    if (this.vwapTool.VwapDataCache.IsLoadedSuccessfully)
                    {
                        // Without a last VWAP item, no marker can be placed; returning here also
                        // skips the anchor lines.
                        if (this.vwapTool.VwapDataCache.LastVwapItem == null)
                        {
                            return;
                        }

                        var alignment = Utils.GetStringFormatFromDataGridViewContentAlignment(param.EvnorixChart.priceScaleRendererSettings.ScaleTextAlignment);

                        if (this.vwapRenderer.Settings.ShowPriceMarker)
                        {
                            // In one-colour mode the line brush is used; otherwise the brush
                            // follows the last item's up or down direction.
                            var br = this.vwapRenderer.Settings.VwapLineDrawingMode == VwapLineDrawingMode.OneColor ? this.vwapRenderer.Settings.LineBrush : this.vwapTool.VwapDataCache.LastVwapItem.Direction == VwapDirection.Up ? this.vwapRenderer.Settings.UpBrush : this.vwapRenderer.Settings.DownBrush;
                            var p = this.CreatePricePointer(this.vwapTool.VwapDataCache.LastVwapItem.Value, series, param.Symbol, br, alignment);
                            // A marker is queued only when its price lies strictly inside the
                            // window's vertical value range.
                            if (p.priceValue > ww.FminFloatY && p.priceValue < ww.FmaxFloatY)
                            {
                                param.DrawPointers.Add(p);
                            }
                        }

                        foreach (var deviation in this.vwapRenderer.Settings.EnabledDeviations)
                        {
                            // Each enabled deviation with a marker yields two pointers: one from
                            // the last VWAP item with the offset, and one with the negated offset.
                            // Each is checked against the visible range on its own.
                            if (deviation.ShowPriceMarker)
                            {
                                var offset = deviation.Calculate(this.vwapTool.VwapDataCache.LastVwapItem);
                                var planePriceUp = 난.난낣.낿(this.vwapTool.VwapDataCache.LastVwapItem, offset);
                                var pUp = this.CreatePricePointer(planePriceUp, series, param.Symbol, deviation.LineBrush, alignment);

                                if (pUp.priceValue > ww.FminFloatY && pUp.priceValue < ww.FmaxFloatY)
                                {
                                    param.DrawPointers.Add(pUp);
                                }

                                var planePriceDown = 난.난낣.낿(this.vwapTool.VwapDataCache.LastVwapItem, -offset);
                                var pDown = this.CreatePricePointer(planePriceDown, series, param.Symbol, deviation.LineBrush, alignment);

                                if (pDown.priceValue > ww.FminFloatY && pDown.priceValue < ww.FmaxFloatY)
                                {
                                    param.DrawPointers.Add(pDown);
                                }
                            }
                        }
                    }
                }
            }

            // Full-height anchor lines appear only while selected, creating or loading, so an
            // idle, loaded tool shows just the VWAP.
            if (this.Tool.CurrentState == SelectionState.Selected || this.Tool.IsCreating || this.vwapTool.VwapDataCache.IsLoading)
            {
                gr.DrawLine(
                    this.borderPen,
                    this.screenPoints[leftPointIndex][0],
                    ww.ClientRectangle.Top,
                    this.screenPoints[leftPointIndex][0],
                    ww.ClientRectangle.Bottom);

                gr.DrawLine(
                    this.borderPen,
                    this.screenPoints[rightPointIndex][0],
                    ww.ClientRectangle.Top,
                    this.screenPoints[rightPointIndex][0],
                    ww.ClientRectangle.Bottom);
            }
        }

        /// <inheritdoc />
        public override void OnThemeChanged()
        {
            base.OnThemeChanged();
            this.borderPen = new Pen(Application.Instance.Themes.SelectedTheme.AccentColor, 2);
            this.loadingTextBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.AccentTextColor);
            this.loadingBackBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.MiddleBackColor);
            this.loadingFont = Resources.Fonts.Regular1125F;
        }

        /// <summary>
        /// Converts a point's time coordinate to the time of the bar it falls on
        /// </summary>
        /// <param name="window">Chart window</param>
        /// <param name="series">Price series of the chart</param>
        /// <param name="time">point coordinate (x)</param>
        /// <param name="useLeftTime">Whether to return the left or the right time of the bar</param>
        /// <returns></returns>
        private DateTime GetBarTime(ChartWindow window, ChartCashItemSeries series, double time, bool useLeftTime = true)
        {
            // The fractional bar index is floored, then clamped to at least 0. For example, 12.7
            // gives bar 12, and -3.2 floors to -4 and becomes bar 0, so points left of the data
            // map to the first bar.
            var barIndex = Math.Max((int)Math.Floor(window.PointsConverter.GetBarIndex(time)), 0);
            return this.GetBarTime(barIndex, series, useLeftTime);
        }

        // returns Time during its calculation at the chart, converts BarIndex to Time
        private DateTime GetBarTime(int barIndex, ChartCashItemSeries series, bool useLeftTime = true)
        {
            var leftTime = 0L;
            var rightTime = 0L;

            // The series fills both bar edges as ticks; the chosen edge becomes a UTC DateTime.
            series.GetTime(barIndex, ref leftTime, ref rightTime);

            return new DateTime(useLeftTime ? leftTime : rightTime, DateTimeKind.Utc);
        }

        /// <summary>
        /// Look for what point was selected
        /// </summary>
        /// <param name="x">Cursors coordinate (x)</param>
        /// <param name="y">Cursors coordinate (y)</param>
        /// <returns>Selected object point id</returns>
        protected override int FindSelectedPoint(int x, int y)
        {
            // Only a selected tool exposes draggable points. The left point is tested first, so it
            // wins when both lines lie within the tolerance.
            if (this.Tool.CurrentState != SelectionState.Selected)
            {
                return NoPointIndex;
            }

            if (this.IsNearPoint(x, leftPointIndex))
            {
                return leftPointIndex;
            }

            if (this.IsNearPoint(x, rightPointIndex))
            {
                return rightPointIndex;
            }

            return NoPointIndex;
        }

        /// <summary>
        /// Checks whether or not the tool's algorithm says that the position of the cursor is close to the tool
        /// </summary>
        /// <param name="x">The position x</param>
        /// <param name="y">The position y</param>
        /// <param name="screenRect">The visible area of the chart</param>
        public override bool IsSelectCheck(int x, int y, Rectangle screenRect)
        {
            // A hovered, loaded VWAP is a hit anywhere along the curve. While loading, only the
            // anchor lines count; otherwise the base rule applies.
            if (this.vwapTool.VwapDataCache.IsLoadedSuccessfully && this.IsHovered)
            {
                return true;
            }

            if (this.vwapTool.VwapDataCache.IsLoading)
            {
                return this.IsNearPoint(x, leftPointIndex) || this.IsNearPoint(x, rightPointIndex);
            }

            return base.IsSelectCheck(x, y, screenRect);
        }

        /// <inheritdoc />
        public override void ProcessMoveFinish()
        {
            // Only a selected tool's move schedules a reload, which the next Draw performs.
            if (this.Tool.CurrentState == SelectionState.Selected)
            {
                this.moveFinished = true;
            }

            base.ProcessMoveFinish();
        }

        /// <summary>
        /// Moves the points of the tools convert to screen point
        /// </summary>
        /// <param name="ww">The ChartWindow where the ToolView is drawed at</param>
        /// <param name="pointNo">number of PointMouseHovered to move, if it is -1, it is considered that we move all tool</param>
        /// <param name="newX">position converted to screen by producing ww.PointsConverter.GetScreenPos from data</param>
        /// <param name="newY">position converted to screen by producing ww.PointsConverter.GetScreenPos from data</param>
        /// <param name="cashItemSeries"></param>
        /// <param name="callFireUpdate">Used for the multiselect move mode to avoid doing that more than one time</param>
        /// <param name="callUpdateAdditionalPoints">Used in redraw mode</param>
        protected override void MoveScreenPoints(ChartWindow ww, int pointNo, double newX, double newY, ChartCashItemSeries cashItemSeries = null, bool callFireUpdate = true, bool callUpdateAdditionalPoints = true)
        {
            // An anchored tool's right point is pinned to the last bar in Draw, so dragging it is
            // ignored.
            if (this.vwapTool.IsAnchored && this.Tool.MovingPoint == rightPointIndex)
            {
                return;
            }

            base.MoveScreenPoints(ww, pointNo, newX, newY, cashItemSeries, callFireUpdate, callUpdateAdditionalPoints);
        }

        /// <summary>
        /// Fires only once when tool is created, some not critical tasks can be performed here
        /// </summary>
        public override void OnFinishCreationTool()
        {
            // The first data request happens on the next Draw after creation.
            this.reloadRequested = true;
            base.OnFinishCreationTool();
        }

        /// <inheritdoc />
        public override void Dispose()
        {
            this.vwapRenderer?.Dispose();
            base.Dispose();
        }

        /// <summary>
        /// Each call overwrites forceReload, so the last call before the next Draw decides whether
        /// the reload is forced.
        /// </summary>
        public void RequestReload(bool forceReload)
        {
            this.reloadRequested = true;
            this.forceReload = forceReload;
        }

        private bool IsNearPoint(int x, int pointIndex)
        {
            // Only x is compared, because the anchors are drawn as full-height vertical lines.
            var distance = Math.Abs(this.screenPoints[pointIndex][0] - x);
            return distance <= HitTestTolerance;
        }

        // Create a pointer for the price
        private DrawPricePointer CreatePricePointer(double price, ChartCashItemSeries series, Symbol symbol, SolidBrush brush, StringFormat format)
        {
            var text = string.Empty;
                
            // For Relative series, both the pointer position and its text use the converted value.
            // For Log series, the text shows the raw price while the pointer is placed at the
            // converted value. Any other data type leaves the text empty and the price unchanged.
            switch (series.settings.DataType)
            {   
                case ChartCashItemSeriesDataType.Absolute:
                    text = symbol.FormatPrice(price); break;
                case ChartCashItemSeriesDataType.Relative:    
                    price = series.settings.relativeDataConverter.Calculate(price);
                    text = price.ToString(g.qf.낭낥()) + g.qf.냶냂(); break;
                case ChartCashItemSeriesDataType.Log:
                    text = symbol.FormatPrice(price); 
                    price = series.settings.logDataConverter.Calculate(price); break;
            }

            return new DrawPricePointer(
                DrawPricePointerTypeEnum.Indicator,
                price,
                brush,
                null,
                text,
                null,
                null,
                format);
        }

        private void OnReloadRequested()
        {
            this.RequestReload(false);
        }
    }
}
