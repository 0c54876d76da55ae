/*
 * Draws a chart window's main price series in one of several styles. These include candles and the
 * bar variants, lines, dots, area, forest, Kagi and points-and-figures, and Draw picks one by
 * ChartDrawingType. Most styles walk the series' cached screen data from the newest item back to
 * the oldest, moving the x position one horizontal-scale step to the left for each item. Kagi
 * starts at the oldest item and moves right. ProcessBarWidth turns the window's scale into a bar
 * width and a left indent. The mouse handlers store the cursor position and a dragging flag, and
 * Draw combines them with chart state so the bar under the cursor is drawn translucent.
 * ThemeChanged and the Settings setter both rebuild or recolor the pens and brushes that every
 * drawing method reads, and several styles then hand the same slots to the cluster renderer.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    using System;
    using System.Collections.Generic;
    using System.Drawing;
    using System.Drawing.Drawing2D;
    using System.Linq;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General;

    /// <summary>
    /// Renders main price of the selected symbol in the chart. Contains methods that use width of the bars to define how the bars should be drawn.
    /// </summary>
    public partial class ChartMainPriceRenderer : ChartBaseRenderer
    {
        #region Fields
        /// <summary>
        /// Chart this renderer draws for, set by the constructor. The drawing methods read its
        /// volume-analysis set, crosshair renderer and model through it, and Dispose sets it to
        /// null.
        /// </summary>
        private Chart chart;

        /// <summary>
        /// Extended settings for cash item series (Range, HeikenAshi, Renko and etc.).
        /// </summary>
        public ChartCashItemSeriesSettings cashSettings = null;

        /// <summary>
        /// Contains an instance of <see cref="System.Drawing.Pen"/> which paints high/low line.
        /// </summary>
        public Pen barsHiLowColorPen;

        /// <summary>
        /// Backing field of BarsLineColorPen; ThemeChanged fills it with the accent color at width
        /// 2, and the Settings setter replaces it with a new pen.
        /// </summary>
        private Pen barsLineColorPen = null;

        /// <summary>
        /// Contains an instance of <see cref="System.Drawing.Pen"/> which paints up bar border.
        /// </summary>
        public Pen wickUpBorderColorPen;

        /// <summary>
        /// Contains an instance of <see cref="System.Drawing.Pen"/> which paints down bar border.
        /// </summary>
        public Pen wickDownBorderColorPen;

        /// <summary>
        /// Backing field of LineTickLastPen, filled by ThemeChanged and replaced by the Settings
        /// setter when the one-tick line color is applied.
        /// </summary>
        private Pen lineTickLastPen = null;

        private Pen backgroundPen;
        /// <summary>
        /// Contains an instance of <see cref="System.Drawing.Pen"/> which is used by forest renderer.
        /// </summary>
        public Pen barsForestPen;
        /// <summary>
        /// Contains an instance of <see cref="System.Drawing.Drawing2D.LinearGradientBrush"/> which is used by forest renderer.
        /// </summary>
        public LinearGradientBrush barsForestBrush;
        /// <summary>
        /// Three-stop color blend for the forest gradient. The constructor fixes its positions at
        /// 0, 0.5 and 1, and ThemeChanged sets its colors. GetRectangleForLpoDrawing moves the
        /// middle stop to the baseline before each forest pass.
        /// </summary>
        private ColorBlend barsForestBrushInterpolationColors;

        /// <summary>
        /// Controlls when main price drawning should be skipped.
        /// </summary>
        /// <remarks>By default it's false.</remarks>
        public bool InvalidState = false;

        /// <summary>
        /// An instance of <see cref="System.Drawing.Drawing2D.LinearGradientBrush"/> which defines how solid price should be painted.
        /// </summary>
        public LinearGradientBrush solidPriceColorBrush;

        private bool drawOutlineUnderBidAskLine = false;

        /// <summary>
        /// Default width 2 for Line and Area strokes. The setter accepts any value; only the
        /// settings dialog limits it to 1 through 10.
        /// </summary>
        private int lineWidth = 2;

        #region Background brushes
        /// <summary>
        /// Translucent copy of the up body brush, rebuilt with alpha 51 by the BarsUpColorBrush
        /// setter; it fills the body of a hovered up candle.
        /// </summary>
        private SolidBrush barsUpColorBrush_background;
        /// <summary>
        /// Translucent copy of the down body brush, rebuilt with alpha 51 by the BarsDownColorBrush
        /// setter; it fills the body of a hovered down candle.
        /// </summary>
        private SolidBrush barsDownColorBrush_background;

        /// <summary>
        /// Opaque up body brush; assign it through BarsUpColorBrush so its translucent copy stays
        /// in step.
        /// </summary>
        private SolidBrush barsUpColorBrush;
        /// <summary>
        /// Opaque down body brush; assign it through BarsDownColorBrush so its translucent copy
        /// stays in step.
        /// </summary>
        private SolidBrush barsDownColorBrush;

        /// <summary>
        /// Alpha 51 of 255, about one fifth opacity. It is used for the translucent body brushes,
        /// the faint border pens, the Kagi hover fill and any per-bar override color while that bar
        /// is hovered.
        /// </summary>
        private const int backgroundAlphaValue = 51;
        #endregion

        #region Highlight alpha values
        /// <summary>
        /// Alpha 127, about half opacity. It is used for the border pens of a hovered Bar,
        /// LinesBreak or Renko bar and for the forest highlight pen.
        /// </summary>
        private const int highlightAlphaValue = 127;
        /// <summary>
        /// Alpha 77, used only for the fill of a hovered doji bar.
        /// </summary>
        private const int dojiHighlightAlphaValue = 77;
        /// <summary>
        /// Alpha 153, used for the high-low pen and the wick pens of a hovered bar.
        /// </summary>
        private const int selectedAlphaValue = 153;
        #endregion

        /// <summary>
        /// Down border pen. ThemeChanged replaces it and the Settings setter recolors it in place.
        /// DrawCandle, Kagi and points-and-figures draw with it, and its color is passed to the
        /// cluster renderer.
        /// </summary>
        public Pen barsDownBorderColorPen;

        /// <summary>
        /// Up border pen, kept the same way as the down border pen and used by the same drawing
        /// paths.
        /// </summary>
        public Pen barsUpBorderColorPen;

        private const int linesThicknessES = 2;

        private const string crossSymbol = "x";

        /// <summary>
        /// Whether the cursor is inside the chart, copied from the chart at the start of every
        /// Draw. When false, isHoverDisabled turns off highlighting.
        /// </summary>
        private bool mouseIn;

        /// <summary>
        /// Set at the start of every Draw from the drawing-settings toolbar renderer. When true,
        /// hover highlighting is off for that pass.
        /// </summary>
        private bool mousePointerIsNotInData;

        /// <summary>
        /// Set by ProcessChartDragging and cleared by the next ProcessMouseMove, so highlighting
        /// stays off for as long as the chart is dragged.
        /// </summary>
        private bool isDragging;

        /// <summary>
        /// Copied each Draw from the container's scroller renderer, and false when any link in that
        /// chain is null.
        /// </summary>
        private bool isScrollerHoverOrMoving;

        /// <summary>
        /// Computed once in the constructor. When true, DrawLine does not split the line at holes.
        /// </summary>
        private readonly bool isOverlayRenderer;
        #endregion Fields

        #region Properties

        /// <summary>
        /// Thickness of a solid price line. Value range is from 1 to 10 px.
        /// </summary>
        public int LineWidth
        {
            // Plain get; nothing here enforces the 1 to 10 range.
            get { return this.lineWidth; }
            set { this.lineWidth = value; }
        }

        /// <summary>
        /// Contains an instance of <see cref="System.Drawing.Pen"/> which is used to paint main line.
        /// </summary>
        public virtual Pen BarsLineColorPen
        {
            // Virtual, so a subclass can supply its own line pen.
            get { return this.barsLineColorPen; }
            set { this.barsLineColorPen = value; }
        }

        /// <summary>
        /// Line pen to be drawn (one tick aggregation only).
        /// </summary>
        public virtual Pen LineTickLastPen
        {
            // Virtual, like BarsLineColorPen.
            get { return this.lineTickLastPen; }
            set { this.lineTickLastPen = value; }
        }

        /// <summary>
        /// Color used as a background of a solid price line (gradient to transparency).
        /// </summary>
        public Color SolidPriceBrushColor
        {
            // Returns the first gradient color. After the setter runs this is the assigned color
            // at alpha 127, not the value as given; for example, assigning opaque red reads back
            // as red with alpha 127.
            get { return this.solidPriceColorBrush.LinearColors[0]; }
            // Builds a gradient from alpha 127 down to fully transparent, while ThemeChanged
            // builds one ending at alpha 25. Both gradients run from point (0,0) to (1,1).
            set { this.solidPriceColorBrush = new LinearGradientBrush(new Point(0, 0), new Point(1, 1), Color.FromArgb(127, value), Color.FromArgb(0, value)); }
        }

        /// <summary>
        /// Fills between the BID -ASK price lines.
        /// </summary>
        public bool DrawOutlineUnderBidAskLine
        {
            get { return this.drawOutlineUnderBidAskLine; }
            set { this.drawOutlineUnderBidAskLine = value; }
        }

        /// <summary>
        /// Contains an instance of <see cref="System.Drawing.SolidBrush"/> which is used to paint the body of up bars.
        /// </summary>
        public SolidBrush BarsUpColorBrush
        {
            get { return this.barsUpColorBrush; }
            set
            {
                // The value must not be null, because the next line reads its Color.
                this.barsUpColorBrush = value;
                // Keeps the translucent copy in step. For example, an opaque green brush gives a
                // background brush of the same green at alpha 51, whatever alpha the source color
                // had.
                this.barsUpColorBrush_background = new SolidBrush(Color.FromArgb(ChartMainPriceRenderer.backgroundAlphaValue, value.Color));
            }
        }

        /// <summary>
        /// Contains an instance of <see cref="System.Drawing.SolidBrush"/> which is used to paint the body of down bars.
        /// </summary>
        public SolidBrush BarsDownColorBrush
        {
            get { return this.barsDownColorBrush; }
            set
            {
                this.barsDownColorBrush = value;
                // Same rule as the up brush: the value must be non-null, and the translucent copy
                // gets alpha 51.
                this.barsDownColorBrush_background = new SolidBrush(Color.FromArgb(ChartMainPriceRenderer.backgroundAlphaValue, value.Color));
            }
        }

        /// <summary>
        /// Contains the latest mouse position.
        /// </summary>
        public Point lasMouseLocation { get; private set; }

        /// <summary>
        /// Shows whether the bar under cursor must not be highlighted: while the chart is dragged, the mouse is outside the chart
        /// or over an area without data, or the scroller is hovered or moved.
        /// </summary>
        private bool isHoverDisabled
        {
            // Any one of the four flags turns highlighting off. Both IsMouseOverRectangle
            // overloads read it, and DrawLine reads it to clear selectedBarIndex.
            get { return this.isDragging || !this.mouseIn || this.mousePointerIsNotInData || this.isScrollerHoverOrMoving; }
        }

        /// <summary>
        /// Controls which type of bars will be drawn by main price renderer.
        /// </summary>
        /// <remarks>By default it's candle chart.</remarks>
        public ChartDrawingType ChartDrawingType = ChartDrawingType.Candle;

        private MultiModeBrush BackgroundBrush = new MultiModeBrush(Color.Empty, 2);

        /// <summary>
        /// Index into DrawLine's point list of the hovered point, or -1 for none. It is a field, so
        /// it keeps its value across Draw calls until DrawLine finds a new hit or sees hover
        /// disabled.
        /// </summary>
        private int selectedBarIndex = -1;

        /// <summary>
        /// True by default, so the constructor's ThemeChanged call always fills every pen and brush
        /// before the first Draw.
        /// </summary>
        private bool ResetColorsOnThemeChanged_val = true;
        #endregion

        #region Constructors
        /// <summary>
        /// Initializes a new instance of the <see cref="ChartMainPriceRenderer"/> class.
        /// </summary>
        /// <param name="evnorixChart">Contains <see cref="TradingPlatform.PresentationLayer.Renderers.Chart.Chart"/> for which the renderer is initialized.</param>
        public ChartMainPriceRenderer(Chart evnorixChart)
        {
            // Kept for the renderer's lifetime; Dispose sets it to null.
            this.chart = evnorixChart;

            // Starts with empty colors and a placeholder span. GetRectangleForLpoDrawing replaces
            // it with a real gradient on every forest pass.
            this.barsForestBrush = new LinearGradientBrush(new PointF(0, 1), new PointF(0, 10), Color.Empty, Color.Empty);
            // The forest pen paints with the gradient brush, not a flat color, which is why the
            // forest pens are built from the pen's brush.
            this.barsForestPen = new Pen(this.barsForestBrush);

            this.barsForestBrushInterpolationColors = new ColorBlend();
            // The middle stop is only a starting value; each forest pass overwrites it with the
            // baseline's relative position.
            this.barsForestBrushInterpolationColors.Positions = new[] { 0.0f, 0.5f, 1.0f };

            this.LineWidth = 2;

            UseInAutoScale = true;

            // Must run before any drawing, because it creates the pens and brushes the drawing
            // methods use, including the colors of the forest blend created just above.
            ThemeChanged(true);

            // Type test made in the base constructor path, so a ChartOverlayMainPriceRenderer
            // subclass is detected even though it goes through this constructor.
            this.isOverlayRenderer = this is ChartOverlayMainPriceRenderer;
        }
        #endregion

        #region Properties

        /// <summary>
        /// Controls are the existing color pens allowed to be reset when the theme will be changed.
        /// </summary>
        /// <remarks>
        /// <para>WARNING: Use only if you need to keep your colors as-is and not to follow the change of the theme! Once this property's value is <see langword="false"/>, you should manage all the colors by yourself/</para>
        /// </remarks>
        public bool ResetColorsOnThemeChanged
        {
            get { return this.ResetColorsOnThemeChanged_val; }
            set { this.ResetColorsOnThemeChanged_val = value; }
        }
        #endregion

        #region Methods
        /// <summary>
        /// Apply the current theme for the renderer.
        /// </summary>
        public override void ThemeChanged(bool apply)
        {
            // When false, nothing is touched, so the colors set earlier through the settings
            // survive a theme switch.
            if (ResetColorsOnThemeChanged)
            {
                // New pen objects replace the old ones, so colors applied earlier through the
                // Settings setter are dropped whenever a theme change resets colors.
                this.wickUpBorderColorPen = new Pen(Application.Instance.Themes.SelectedTheme.BuyColor);
                this.wickDownBorderColorPen = new Pen(Application.Instance.Themes.SelectedTheme.SellColor);
                this.barsHiLowColorPen = new Pen(Application.Instance.Themes.SelectedTheme.PrimaryTextColor);
                // Width 2 here is a base value; GetPenWithProcessedLineWidth rebuilds every pen
                // with a width chosen from the style and the scale.
                this.BarsLineColorPen = new Pen(Application.Instance.Themes.SelectedTheme.AccentColor, 2f);
                // Alpha runs from 127 to 25, so the solid-price area fades but does not vanish,
                // unlike the gradient built by the SolidPriceBrushColor setter.
                this.solidPriceColorBrush = new LinearGradientBrush(new Point(0, 0), new Point(1, 1), Color.FromArgb(127, Application.Instance.Themes.SelectedTheme.AccentColor), Color.FromArgb(25, Application.Instance.Themes.SelectedTheme.AccentColor));

                // Assigned through the properties so the alpha-51 background brushes are rebuilt
                // as well.
                this.BarsUpColorBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.BuyColor);
                this.BarsDownColorBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.SellColor);

                this.barsUpBorderColorPen = new Pen(Application.Instance.Themes.SelectedTheme.BuyColor);
                this.barsDownBorderColorPen = new Pen(Application.Instance.Themes.SelectedTheme.SellColor);

                // Opaque at both ends and lighter in the middle. Because the middle stop is moved
                // to the baseline, forest bars fade toward the baseline and darken away from it.
                this.barsForestBrushInterpolationColors.Colors = new[]
            {
                Color.FromArgb(230, Application.Instance.Themes.SelectedTheme.AccentColor),
                Color.FromArgb(90, Application.Instance.Themes.SelectedTheme.AccentColor),
                Color.FromArgb(230, Application.Instance.Themes.SelectedTheme.AccentColor)
            };

                this.LineTickLastPen = new Pen(Application.Instance.Themes.SelectedTheme.AccentColor);

                // Width 3, set through an object initializer on the new pen.
                this.backgroundPen = new Pen(Application.Instance.Themes.SelectedTheme.SecondaryBackColor)
                {
                    Width = 3.0f
                };
            }
        }

        /// <summary>
        /// Draws main price using cash data.
        /// </summary>
        public override void Draw(Graphics gr, ChartWindow window, ChartWindowsContainerBase windowsContainer, object advParams = null)
        {
            // Direct cast: advParams must be a non-null ChartRendererDrawingAdvancedParams despite
            // its null default, because the next line indexes its Tag.
            ChartRendererDrawingAdvancedParams drawingParams = (ChartRendererDrawingAdvancedParams)advParams;
            // Runs before any early return, so the pass is marked as foreground even when nothing
            // is drawn.
            drawingParams.Tag[ChartRendererDrawingAdvancedParamsEnum.CurrentDrawingType] = ChartToolRendererDrawingType.Foreground;

            if (Visible == false)
                return;

            // Only cash-item series can be drawn; any other series type makes Draw return without
            // drawing.
            ChartCashItemSeries series = this.Series as ChartCashItemSeries;
            if (series == null)
                return;

            if (InvalidState)
                return;

            // Hover inputs are refreshed at the start of each pass, so highlighting uses the chart
            // state of this frame.
            this.mouseIn = drawingParams.EvnorixChart.MouseIn;
            if (drawingParams.EvnorixChart._chartDrawingSettingsToolbarRenderer != null && drawingParams.EvnorixChart._chartDrawingSettingsToolbarRenderer.ShouldHideCrosshair(drawingParams.CursorPosition))
                this.mousePointerIsNotInData = true;
            else
                this.mousePointerIsNotInData = false;
            // Null-conditional chain: with no container or scroller renderer this is false, so
            // hover stays possible.
            this.isScrollerHoverOrMoving = window?.WindowsContainer?.scrollerRenderer?.isHoverOrMoving ?? false;

            Rectangle clientRectangle = window.ClientRectangle;

            // Clips all drawing to the client area. ResetClip at the end of the method undoes it,
            // and no return occurs between the two calls.
            gr.SetClip(clientRectangle);

            // The cast truncates a fractional scale, for example 12.7 becomes 12 pixels per slot.
            int xScaleForWindow = (int)window.XScale;
            // The newest item takes the rightmost slot. With Right 800 and scale 12, posX starts
            // at 788, so that slot spans 788 to 800.
            double posX = clientRectangle.Right - xScaleForWindow;
            // When clusters are visible, cluster mode makes the bar fill the whole slot with no
            // indent. DrawCandle recomputes these values without cluster mode when it draws
            // candles.
            ProcessBarWidth(window, out int barW, out int leftBorder, this.chart.VolumeAnalysisRenderersSet.ClusterVisible);

            // Without a crosshair renderer, highlighting is on by default.
            bool selectedBarNeedsToBeHighlighted = this.chart.crossHairRenderer != null ? this.chart.crossHairRenderer.IsBarHighlight : true;

            // A ChartDrawingType without a case draws nothing, but the clip is still reset below.
            switch (this.ChartDrawingType)
            {
                case ChartDrawingType.Bar:
                case ChartDrawingType.Candle:
                case ChartDrawingType.Mitano:
                case ChartDrawingType.HLC:
                case ChartDrawingType.BarHL:
                case ChartDrawingType.HL:
                    this.DrawCandle(gr, window, xScaleForWindow, posX, leftBorder, barW, series, selectedBarNeedsToBeHighlighted);
                    break;
                case ChartDrawingType.LinesBreak:
                case ChartDrawingType.Renko:
                    this.DrawCandle(gr, window, xScaleForWindow, posX, leftBorder, barW, series, selectedBarNeedsToBeHighlighted);
                    break;
                case ChartDrawingType.Line:
                case ChartDrawingType.Dot:
                case ChartDrawingType.DotLine:
                    this.DrawLine(gr, window, xScaleForWindow, posX, leftBorder, barW, series, selectedBarNeedsToBeHighlighted);
                    break;
                case ChartDrawingType.Area:
                    this.DrawLine(gr, window, xScaleForWindow, posX, leftBorder, barW, series, selectedBarNeedsToBeHighlighted);
                    break;
                case ChartDrawingType.Forest:
                    this.DrawForest(gr, window, xScaleForWindow, posX, leftBorder, barW, series, selectedBarNeedsToBeHighlighted);
                    break;
                case ChartDrawingType.Kagi:
                    this.DrawKagi(gr, window, xScaleForWindow, posX, leftBorder, barW, series, selectedBarNeedsToBeHighlighted);
                    break;
                case ChartDrawingType.PointsAndFigures:
                    // Points-and-figures takes no highlight flag; its marks are never drawn
                    // highlighted.
                    this.DrawPointsAndFigures(gr, window, xScaleForWindow, posX, leftBorder, barW, series);
                    break;
            }

            // Restores an unclipped Graphics for the renderers drawn after this one.
            gr.ResetClip();
        }

        private void DrawCandle(Graphics gr, ChartWindow window, int xScaleForWindow, double posX, int leftBorder, int barW, ChartCashItemSeries series, bool selectedBarNeedsToBeHighlighted)
        {
            // Start position kept so the cluster renderer can begin again from the rightmost slot
            // after the bar loop has moved posX left.
            double tmppos = posX;

            // These scaled pens come from the border pens and keep the source alpha. They are the
            // unhovered border and wick pens of Bar, LinesBreak and Renko bars and of bodies.
            Pen barsDownWickPenScaled = this.GetPenWithProcessedLineWidth(window, this.barsDownBorderColorPen);
            Pen barsUpWickPenScaled = this.GetPenWithProcessedLineWidth(window, this.barsUpBorderColorPen);
            Pen lineThicknessESPenScaled = this.GetPenWithProcessedLineWidth(window, this.barsHiLowColorPen);

            // True when the cluster renderer can draw only imbalances at this bar width. In that
            // case candles are drawn first and the imbalance layer goes over them.
            bool clusterMode = this.chart.VolumeAnalysisRenderersSet.ClusterCanOnlyImbalanceDraw(barW);

            // Candles are drawn unless clusters are visible, can be fully drawn at this width, and
            // the window is not an overlay. In that case only the cluster renderer draws the
            // slots.
            if (!this.chart.VolumeAnalysisRenderersSet.ClusterVisible || clusterMode || !this.chart.VolumeAnalysisRenderersSet.ClusterCanFullDraw(barW) || window is ChartOverlayWindow)
            {
                // Overrides Draw's cluster-mode width and indent, so candle geometry keeps its
                // normal inset. These recomputed values are also what the cluster renderer gets in
                // imbalance mode.
                ProcessBarWidth(window, out barW, out leftBorder, false);

                List<ChartCashItemSeriesCacheScreenData> chartScreenData = series.ChartScreenData;
                Rectangle clientRectangle = window.ClientRectangle;

                Pen barsDownWickPen = this.GetPenWithProcessedLineWidth(window, this.wickDownBorderColorPen);
                Pen barsUpWickPen = this.GetPenWithProcessedLineWidth(window, this.wickUpBorderColorPen);

                // Background duplicates
                Pen barsDownBorderPen = this.GetPenWithProcessedLineWidth(window, this.barsDownBorderColorPen, backgroundAlphaValue);
                // Alpha-51 border pens. Their brushes fill the high-low band of a hovered Bar,
                // LinesBreak or Renko bar.
                Pen barsUpBorderPen = this.GetPenWithProcessedLineWidth(window, this.barsUpBorderColorPen, backgroundAlphaValue);

                // Alpha-127 border pens, used for the lines of a hovered Bar, LinesBreak or Renko
                // bar.
                Pen barsDownBorderPen_Forever = this.GetPenWithProcessedLineWidth(window, this.barsDownBorderColorPen, highlightAlphaValue);
                Pen barsUpBorderPen_Forever = this.GetPenWithProcessedLineWidth(window, this.barsUpBorderColorPen, highlightAlphaValue);

                // Alpha-153 high-low pen for a hovered doji.
                Pen lineThicknessESPen_forever = this.GetPenWithProcessedLineWidth(window, this.barsHiLowColorPen, selectedAlphaValue);

                // Alpha-153 wick pens for hovered candles; they also become the border pen of a
                // hovered body.
                Pen barsDownWickPen_forever = this.GetPenWithProcessedLineWidth(window, this.wickDownBorderColorPen, selectedAlphaValue);
                Pen barsUpWickPen_forever = this.GetPenWithProcessedLineWidth(window, this.wickUpBorderColorPen, selectedAlphaValue);

                // Read once and passed to GetScreenYFast for every item, so the bottom is not
                // fetched again inside the loop.
                int clientBottom = window.ClientRectangle.Bottom;

                // Drawing from the end of the series
                for (int i = chartScreenData.Count - 1; i >= 0; i--)
                {
                    // Per-bar state, reset on every pass. barIsSelected switches to the hover pens
                    // and brushes. highLowLineIsSelected stops the body border for a hovered Bar,
                    // LinesBreak or Renko bar.
                    bool barIsSelected = false;
                    bool highLowLineIsSelected = false;
                    double close = chartScreenData[i].Close;
                    double open = chartScreenData[i].Open;
                    double high = chartScreenData[i].High;
                    double low = chartScreenData[i].Low;
                    bool hole = chartScreenData[i].Hole;

                    // A hole leaves its slot empty, but posX still steps so later bars stay
                    // aligned with their slots.
                    if (hole)
                    {
                        posX -= xScaleForWindow;
                        continue;
                    }

                    // Y_Open is taken from the close price and Y_Close from the open price. Every
                    // branch below relies on this pairing, so Y_Open is the close level on screen
                    // and Y_Close the open level. Screen Y grows downward, so Y_High is no greater
                    // than Y_Low.
                    int Y_Open = (int)window.PointsConverter.GetScreenYFast(close, clientBottom);
                    int Y_Close = (int)window.PointsConverter.GetScreenYFast(open, clientBottom);
                    int Y_High = (int)window.PointsConverter.GetScreenYFast(high, clientBottom);
                    int Y_Low = (int)window.PointsConverter.GetScreenYFast(low, clientBottom);

                    // CropY returns false when the whole high-low range lies above or below the
                    // client area. Otherwise it clamps the four values into the area before
                    // drawing.
                    if (!CropY(clientRectangle, ref Y_Open, ref Y_Close, ref Y_High, ref Y_Low))
                    {
                        posX -= xScaleForWindow;
                        continue;
                    }

                    // A bar is down when it opened above its close. Equal open and close count as
                    // a doji and are handled separately.
                    bool isNegative = open > close;
                    bool isDoji = close - open == 0;
                    // Gives a body at least one pixel of height when open and close differ in
                    // price but map to the same screen row.
                    int fakeHeigth = (Y_Open - Y_Close == 0 ? 1 : 0);

                    // Stays empty for styles that draw only lines; the border step skips an empty
                    // rectangle.
                    Rectangle rectForDefoultBarDrawning = Rectangle.Empty;
                    // True means the final fill-and-border step is skipped. A branch clears it
                    // when it has a body rectangle to paint or a hovered band to fill.
                    bool drawDown = true;

                    // Center column of the bar. With posX 788, leftBorder 3 and barW 7 this gives
                    // 788 + 3 + 3 = 794.
                    int x = (int)(posX + leftBorder + barW / 2);

                    // A one-pixel bar is drawn at its left edge, with no half-width offset.
                    if (barW == 1)
                        x = (int)posX + leftBorder;

                    SolidBrush sBrush = null;
                    Pen borderPen = null;
                    if (isDoji)
                    {
                        // The doji tick runs from the bar's left edge to its right edge. The end
                        // is pulled in by one pixel when the span is odd, so the span is even and
                        // the center column falls in its middle.
                        int tmppos_OneB = (int)posX + leftBorder;
                        int tmppos_OneE = (int)(posX + leftBorder + barW);

                        // For example, 791 to 798 spans 7, so the end becomes 797. For barW 1 the
                        // span 1 drops to 0 and the next check restores it.
                        if ((tmppos_OneE - tmppos_OneB) % 2 != 0)
                            tmppos_OneE--;
                        if (tmppos_OneB == tmppos_OneE)
                            tmppos_OneE++;

                        // A one-pixel doji collapses both ends onto the center column.
                        if (barW == 1)
                            tmppos_OneB = tmppos_OneE = x;

                        // The hit rectangle covers the high-low range. Only its horizontal extent
                        // matters for hover.
                        rectForDefoultBarDrawning = new Rectangle(tmppos_OneB, Y_High, Math.Abs(tmppos_OneB - tmppos_OneE) + 1, Math.Abs(Y_High - Y_Low));
                        if (this.IsMouseOverRectangle(rectForDefoultBarDrawning) && selectedBarNeedsToBeHighlighted)
                        {
                            drawDown = false;
                            barIsSelected = true;

                            // A pen built from a color exposes a SolidBrush, which this cast
                            // relies on. The alpha-77 fill is painted in the final step, because
                            // drawDown is cleared just above.
                            sBrush = (SolidBrush)this.GetPenWithProcessedLineWidth(window, this.barsHiLowColorPen, dojiHighlightAlphaValue).Brush;
                        }

                        // The hovered doji gets the alpha-153 high-low pen.
                        Pen barPen = barIsSelected ? lineThicknessESPen_forever : lineThicknessESPenScaled;

                        // Mitano shades the range at alpha 50, HL fills it solid, and every other
                        // style draws a single high-low line.
                        if (this.ChartDrawingType == ChartDrawingType.Mitano)
                            gr.FillRectangle(new SolidBrush(Color.FromArgb(50, this.barsHiLowColorPen.Color)), rectForDefoultBarDrawning);
                        else if (this.ChartDrawingType == ChartDrawingType.HL)
                            gr.FillRectangle(new SolidBrush(this.barsHiLowColorPen.Color), rectForDefoultBarDrawning);
                        else
                            gr.DrawLine(barPen, x, Y_High, x, Y_Low);

                        // HLC draws a right-hand tick at the close level. BarHL marks the open
                        // level with a one-pixel ellipse. The rest draw a tick across the full
                        // width at the open level, which equals the close for a doji.
                        if (this.ChartDrawingType == ChartDrawingType.HLC)
                            gr.DrawLine(barPen, x, Y_Open, tmppos_OneE, Y_Open);
                        else if (this.ChartDrawingType == ChartDrawingType.BarHL)
                            gr.DrawEllipse(barPen, x, Y_Close, 1, 1);
                        else
                            gr.DrawLine(barPen, tmppos_OneB, Y_Close, tmppos_OneE, Y_Close);
                    }
                    else
                    {
                        if (isNegative)
                        {
                            // Down-bar defaults; hover may replace both.
                            sBrush = this.BarsDownColorBrush;
                            borderPen = barsDownWickPenScaled;

                            ChartDrawingType drawingType = this.ChartDrawingType;
                            // These three styles draw bar lines and no body: a vertical high-low
                            // line and a right tick at the close. Bar also draws a left tick at
                            // the open.
                            if (drawingType == ChartDrawingType.Bar || drawingType == ChartDrawingType.LinesBreak || drawingType == ChartDrawingType.Renko)
                            {
                                // Spans the bar's width and one pixel beyond the high and the low.
                                // Its fill paints the translucent band of a hovered bar.
                                rectForDefoultBarDrawning = new Rectangle(x - barW / 2, Y_High - 1, barW, Y_Low - Y_High + 2);
                                bool ret = this.IsMouseOverRectangle(rectForDefoultBarDrawning) && selectedBarNeedsToBeHighlighted;
                                if (ret)
                                {
                                    // The alpha-51 brush fills the band in the final step. The
                                    // selected flag stops the border, and the lines switch to
                                    // alpha-127 pens.
                                    sBrush = (SolidBrush)barsDownBorderPen.Brush;
                                    highLowLineIsSelected = true;
                                    barIsSelected = true;
                                    drawDown = false;
                                }

                                Pen barPen;
                                // A per-bar appearance color overrides the border pen, and drops
                                // to alpha 51 while the bar is hovered.
                                if (chartScreenData[i].BarAppearance != null)
                                {
                                    var barColor = chartScreenData[i].BarAppearance.BarColor;
                                    borderPen = new Pen(ret ? Color.FromArgb(backgroundAlphaValue, barColor) : barColor);
                                }

                                // A hovered bar uses the alpha-127 pen even when an override color
                                // exists.
                                barPen = barIsSelected ? barsDownBorderPen_Forever : borderPen;

                                gr.DrawLine(barPen, x, Y_High, x, Y_Low);

                                // Left tick at the open level, from the bar's left edge to the
                                // center.
                                if (this.ChartDrawingType == ChartDrawingType.Bar)
                                    gr.DrawLine(barPen, (int)posX + leftBorder, Y_Close, x, Y_Close);

                                // Right end of the close tick; for a one-pixel bar it collapses
                                // onto the center.
                                int barEstremityX = (int)posX + leftBorder + barW;
                                if (barW == 1)
                                {
                                    barEstremityX = x;
                                }

                                if (this.ChartDrawingType != ChartDrawingType.BarHL)
                                    gr.DrawLine(barPen, x, Y_Open, barEstremityX, Y_Open);
                            }
                            else // Same logic for HL, HLC, BarHl and etc.
                            {
                                // The remaining styles, Candle, Mitano, HLC, BarHL, HL and others,
                                // draw a body, or a full-range block for HL.
                                if (barW == 1)
                                {
                                    // At one pixel wide, Mitano gets an alpha-50 high-low line and
                                    // HL a solid one. Every style then draws the open-close
                                    // segment.
                                    if (this.ChartDrawingType == ChartDrawingType.Mitano)
                                        gr.DrawLine(new Pen(Color.FromArgb(50, this.barsDownBorderColorPen.Color)), x, Y_High, x, Y_Low);

                                    if (this.ChartDrawingType == ChartDrawingType.HL)
                                        gr.DrawLine(this.barsDownBorderColorPen, x, Y_High, x, Y_Low); // draw high-low

                                    // The shared pen is narrowed to one pixel for this line and
                                    // then restored, because it is also the source for the border
                                    // pens built from it. The int cast drops any fractional width
                                    // on restore.
                                    int barsDownBorderColorPenWidthOld = (int)this.barsDownBorderColorPen.Width;
                                    this.barsDownBorderColorPen.Width = 1;
                                    gr.DrawLine(this.barsDownBorderColorPen, x, Y_Open, x, Y_Close); // draw open-close line
                                    this.barsDownBorderColorPen.Width = barsDownBorderColorPenWidthOld;
                                }
                                else
                                {
                                    // Body rectangle for a down bar, from the open level at its
                                    // top down to the close level.
                                    if (this.ChartDrawingType != ChartDrawingType.HL)
                                    {
                                        // For example, an open at Y 200 and a close at Y 210 give
                                        // a height of 10. When both are at Y 205 the one-pixel
                                        // minimum gives a height of 1.
                                        int rectHeightShift = Y_Open - Y_Close + fakeHeigth;
                                        rectForDefoultBarDrawning = new Rectangle((int)posX + leftBorder, Y_Close, barW, rectHeightShift);
                                    }
                                    else
                                    {
                                        // HL fills the whole range with the same one-pixel margin
                                        // as bar lines.
                                        rectForDefoultBarDrawning = new Rectangle(x - barW / 2, Y_High - 1, barW, Y_Low - Y_High + 2);
                                    }
                                    // Only bars wider than one pixel get the fill-and-border step.
                                    drawDown = false;
                                }

                                // For a one-pixel bar the rectangle is still empty here, so its
                                // hover test still matches any cursor X from 0 to the rectangle's
                                // right edge.
                                if (this.IsMouseOverRectangle(rectForDefoultBarDrawning) && selectedBarNeedsToBeHighlighted)
                                {
                                    barIsSelected = true;
                                    sBrush = this.barsDownColorBrush_background;
                                    borderPen = barsDownWickPen_forever;
                                }

                                // Mitano and HL draw no separate wicks; the full range is
                                // covered by their fill.
                                if (this.ChartDrawingType != ChartDrawingType.Mitano && this.ChartDrawingType != ChartDrawingType.HL)
                                {
                                    // The wick pen switches to alpha 153 on hover, before any
                                    // per-bar wick color is applied.
                                    Pen wickPen = barIsSelected ? barsDownWickPen_forever : barsDownWickPen;
                                    if (chartScreenData[i].BarAppearance != null)
                                    {
                                        if (!chartScreenData[i].BarAppearance.WickColor.IsEmpty)
                                        {
                                            bool ret = this.IsMouseOverRectangle(rectForDefoultBarDrawning) && selectedBarNeedsToBeHighlighted;
                                            var wickcolor = chartScreenData[i].BarAppearance.WickColor;
                                            // An override wick color keeps the width chosen for
                                            // this scale, and drops to alpha 51 while hovered.
                                            wickPen = new Pen(ret ? Color.FromArgb(backgroundAlphaValue, wickcolor) : wickcolor, wickPen.Width);
                                        }
                                    }

                                    // Wicks run from the high to the body top and from the low to
                                    // the body bottom. They are drawn before the body, so the fill
                                    // in the final step covers any overlap.
                                    gr.DrawLine(wickPen, x, Y_High, x, Y_Close); // draw high-open line
                                    gr.DrawLine(wickPen, x, Y_Low, x, Y_Open); // draw low-close line
                                }
                            }
                        }
                        else
                        {
                            // Up-bar defaults; this branch mirrors the down branch with the up
                            // pens and brushes.
                            sBrush = this.BarsUpColorBrush;
                            borderPen = barsUpWickPenScaled;

                            ChartDrawingType drawingType = this.ChartDrawingType;
                            // Same bar-line handling as the down branch, but with the up border
                            // pens.
                            if (drawingType == ChartDrawingType.Bar || drawingType == ChartDrawingType.LinesBreak || drawingType == ChartDrawingType.Renko)
                            {
                                rectForDefoultBarDrawning = new Rectangle(x - barW / 2, Y_High - 1, barW, Y_Low - Y_High + 2);
                                bool ret = this.IsMouseOverRectangle(rectForDefoultBarDrawning) && selectedBarNeedsToBeHighlighted;
                                if (ret)
                                {
                                    // The alpha-51 up border brush fills the hovered band.
                                    sBrush = (SolidBrush)barsUpBorderPen.Brush;
                                    highLowLineIsSelected = true;
                                    barIsSelected = true;
                                    drawDown = false;
                                }
                                Pen barPen;

                                if (chartScreenData[i].BarAppearance != null)
                                {
                                    var barColor = chartScreenData[i].BarAppearance.BarColor;
                                    borderPen = new Pen(ret ? Color.FromArgb(backgroundAlphaValue, barColor) : barColor);
                                }

                                // A hovered up bar switches to the alpha-127 up border pen.
                                barPen = barIsSelected ? barsUpBorderPen_Forever : borderPen;

                                gr.DrawLine(barPen, x, Y_High, x, Y_Low);

                                if (this.ChartDrawingType == ChartDrawingType.Bar)
                                    gr.DrawLine(barPen, (int)posX + leftBorder, Y_Close, x, Y_Close);

                                int barEstremityX = (int)posX + leftBorder + barW;
                                if (barW == 1)
                                {
                                    barEstremityX = x;
                                }

                                if (this.ChartDrawingType != ChartDrawingType.BarHL)
                                    gr.DrawLine(barPen, x, Y_Open, barEstremityX, Y_Open);
                            }
                            else // Same logic for HL, HLC, BarHl and etc.
                            {
                                // One-pixel up bars follow the same thin-line rules as down bars.
                                if (barW == 1)
                                {
                                    if (this.ChartDrawingType == ChartDrawingType.Mitano)
                                        gr.DrawLine(new Pen(Color.FromArgb(50, this.barsUpBorderColorPen.Color)), x, Y_High, x, Y_Low);

                                    if (this.ChartDrawingType == ChartDrawingType.HL)
                                        gr.DrawLine(this.barsUpBorderColorPen, x, Y_High, x, Y_Low); // draw high-low

                                    // Same temporary narrowing and restore of the shared up border
                                    // pen as for down bars.
                                    int barsUpBorderColorPenWidthOld = (int)this.barsUpBorderColorPen.Width;
                                    this.barsUpBorderColorPen.Width = 1;
                                    gr.DrawLine(this.barsUpBorderColorPen, x, Y_Open, x, Y_Close); // draw open-close line
                                    this.barsUpBorderColorPen.Width = barsUpBorderColorPenWidthOld;
                                }
                                else
                                {
                                    if (this.ChartDrawingType != ChartDrawingType.HL)
                                    {
                                        // For an up bar the close is higher, so the close level
                                        // (Y_Open) is the top. An open at Y 210 and a close at Y
                                        // 200 give a rectangle at 200 with height 10.
                                        int rectHeightShift = Y_Close - Y_Open + fakeHeigth;
                                        rectForDefoultBarDrawning = new Rectangle((int)posX + leftBorder, Y_Open, barW, rectHeightShift);
                                    }
                                    else
                                    {
                                        rectForDefoultBarDrawning = new Rectangle(x - barW / 2, Y_High - 1, barW, Y_Low - Y_High + 2);
                                    }
                                    drawDown = false;
                                }

                                // A hovered up body uses the alpha-51 up fill and the alpha-153 up
                                // wick pen as its border.
                                if (this.IsMouseOverRectangle(rectForDefoultBarDrawning) && selectedBarNeedsToBeHighlighted)
                                {
                                    barIsSelected = true;
                                    sBrush = this.barsUpColorBrush_background;
                                    borderPen = barsUpWickPen_forever;
                                }

                                if (this.ChartDrawingType != ChartDrawingType.Mitano && this.ChartDrawingType != ChartDrawingType.HL)
                                {
                                    // Up wick pen, with the same hover and override rules as the
                                    // down wick.
                                    Pen wickPen = barIsSelected ? barsUpWickPen_forever : barsUpWickPen;
                                    if (chartScreenData[i].BarAppearance != null)
                                    {
                                        if (!chartScreenData[i].BarAppearance.WickColor.IsEmpty)
                                        {
                                            bool ret = this.IsMouseOverRectangle(rectForDefoultBarDrawning) && selectedBarNeedsToBeHighlighted;
                                            var wickcolor = chartScreenData[i].BarAppearance.WickColor;
                                            wickPen = new Pen(ret ? Color.FromArgb(backgroundAlphaValue, wickcolor) : wickcolor, wickPen.Width);
                                        }
                                    }

                                    // Wicks from the high to the close level and from the low to
                                    // the open level, covered afterwards by the body fill.
                                    gr.DrawLine(wickPen, x, Y_High, x, Y_Open); // draw high-close line
                                    gr.DrawLine(wickPen, x, Y_Low, x, Y_Close); // draw low-open line
                                }
                            }
                        }
                    }

                    // Final step for bars that have a rectangle: fill first, then border.
                    if (!drawDown)
                    {
                        if (sBrush != null)
                        {
                            // A per-bar color replaces whichever brush was chosen, including the
                            // hover brush, and drops to alpha 51 while hovered.
                            if (chartScreenData[i].BarAppearance != null)
                            {
                                var barcolor = chartScreenData[i].BarAppearance.BarColor;
                                sBrush = new SolidBrush(this.IsMouseOverRectangle(rectForDefoultBarDrawning) && selectedBarNeedsToBeHighlighted ? Color.FromArgb(backgroundAlphaValue, barcolor) : barcolor);
                            }

                            // Mitano first shades the whole high-low range at alpha 50 behind
                            // the body.
                            if (this.ChartDrawingType == ChartDrawingType.Mitano)
                            {
                                // Mitano shades the full high-low range at alpha 50 of the body
                                // color, behind the body.
                                Rectangle highLowRect = new Rectangle(rectForDefoultBarDrawning.Left, Y_High, rectForDefoultBarDrawning.Width, Y_Low - Y_High);
                                gr.FillRectangle(new SolidBrush(Color.FromArgb(50, sBrush.Color)), highLowRect);
                            }

                            gr.FillRectangle(sBrush, rectForDefoultBarDrawning);
                        }

                        // No border for a hovered Bar, LinesBreak or Renko band, for an empty
                        // rectangle, or when no border pen was set (a hovered doji).
                        if (borderPen != null && !rectForDefoultBarDrawning.IsEmpty && !highLowLineIsSelected)
                        {
                            // The inset below uses the width of the pen picked before any
                            // override, and an override pen keeps that width.
                            Pen borderPenOld = borderPen;

                            if (chartScreenData[i].BarAppearance != null)
                            {
                                if (!chartScreenData[i].BarAppearance.BorderColor.IsEmpty)
                                {
                                    bool ret = this.IsMouseOverRectangle(rectForDefoultBarDrawning) && selectedBarNeedsToBeHighlighted;
                                    var bordercolor = chartScreenData[i].BarAppearance.BorderColor;
                                    borderPen = new Pen(ret ? Color.FromArgb(backgroundAlphaValue, bordercolor) : bordercolor, borderPen.Width);
                                }
                            }

                            Rectangle usedrect = rectForDefoultBarDrawning;
                            // The outline is inset so it stays inside the body. Width 1 gives X+0,
                            // Y+0, W−1, H−1. Width 2 gives X+1, Y+1, W−2, H−3. Width 3 gives X+1,
                            // Y+1, W−3, H−3.
                            int shift = (int)borderPenOld.Width;
                            usedrect.X += shift / 2;
                            usedrect.Y += shift / 2;
                            usedrect.Width -= shift;
                            usedrect.Height -= shift - shift % 2 + 1;
                            gr.DrawRectangle(borderPen, usedrect);

                            // When the inset leaves no height, for example a one-pixel body, the
                            // whole rectangle is filled with the border brush, so a flat body
                            // still shows as a line.
                            if (usedrect.Height <= 0)
                                gr.FillRectangle(borderPen.Brush, rectForDefoultBarDrawning);
                        }
                    }

                    // Steps one slot left to the next older item.
                    posX -= xScaleForWindow;
                }

                // In imbalance-only mode the cluster layer is drawn over the finished bars,
                // starting again from the rightmost slot.
                if (clusterMode)
                {
                    posX = tmppos;
                    this.chart.VolumeAnalysisRenderersSet.ClusterChartRenderer.Draw(gr, window, xScaleForWindow, posX, leftBorder, barW, series, this.barsUpBorderColorPen.Color, this.barsDownBorderColorPen.Color, barsHiLowColorPen.Color);
                }
            }
            else
            {
                // Full cluster mode: the cluster renderer draws every slot and this method draws
                // no bars, using Draw's cluster-mode width and indent.
                posX = tmppos;
                this.chart.VolumeAnalysisRenderersSet.ClusterChartRenderer.Draw(gr, window, xScaleForWindow, posX, leftBorder, barW, series, this.barsUpBorderColorPen.Color, this.barsDownBorderColorPen.Color, barsHiLowColorPen.Color);
            }
        }

        /// <summary>
        /// Hover test on X only, so the whole column counts. Both bounds are inclusive, and Right
        /// is X plus Width, so neighbouring bars can both match at a shared edge column.
        /// </summary>
        private bool IsMouseOverRectangle(Rectangle rectangle)
        {
            // For example, the rectangle X 791 with width 7 matches cursor X 791 through 798.
            bool horizontalMods = this.lasMouseLocation.X >= rectangle.X && this.lasMouseLocation.X <= rectangle.Right;
            bool result = horizontalMods && (!this.isHoverDisabled);
            return result;
        }

        /// <summary>
        /// Centered variant. For a center of 794 and barW 7 it matches X 791 through 797; a barW of
        /// 1 matches only the center column.
        /// </summary>
        private bool IsMouseOverRectangle(int posX, int barW)
        {
            bool horizontalMods = this.lasMouseLocation.X >= posX - barW / 2 && this.lasMouseLocation.X <= posX + barW / 2;
            bool result = horizontalMods && (!this.isHoverDisabled);
            return result;
        }

        private void DrawLine(Graphics gr, ChartWindow window, int xScaleForWindow, double posX, int leftBorder, int barW, ChartCashItemSeries series, bool selectedBarNeedsToBeHighlighted)
        {
            // Start position kept for the cluster renderer after the loop.
            double tmppos = posX;

            List<ChartCashItemSeriesCacheScreenData> chartScreenData = series.ChartScreenData;
            // One-tick aggregation makes the loop also collect open-price points.
            Period tmpAggreation = series.CashItem.historicalData.Aggregation.GetPeriod;

            // Close points of the current segment, handed to DrawArea and restarted at each hole.
            List<Point> points = new List<Point>();
            // Collects open points for one-tick data. In Area mode it also holds the topmost close
            // point.
            List<Point> pointsOnlyClosePrice = new List<Point>();
            // Dot rectangles and, in the parallel list, whether each dot belongs to a down bar.
            List<Rectangle> rects = new List<Rectangle>();
            List<bool> rectsDots = new List<bool>();

            int dotSize;

            // Dot size grows with the slot width; for example, a scale of 4 gives 4-pixel dots and
            // a scale of 20 gives 8.
            if (xScaleForWindow < 3)
                dotSize = 2;
            else if (xScaleForWindow < 6)
                dotSize = 4;
            else if (xScaleForWindow < 16)
                dotSize = 6;
            else
                dotSize = 8;

            for (int i = chartScreenData.Count - 1; i >= 0; i--)
            {
                // Outside overlay mode a hole ends the current segment, so the line is not drawn
                // across the gap. The flush passes -1, so no point is highlighted in it.
                if (chartScreenData[i].Hole && !this.isOverlayRenderer)
                {
                    this.DrawArea(gr, window, points, pointsOnlyClosePrice, tmpAggreation, rects, rectsDots, dotSize, -1);
                    points.Clear();
                    rects.Clear();
                }

                double close = chartScreenData[i].Close;
                double open = chartScreenData[i].Open;

                // A zero price counts as missing, except for Relative data where zero is a real
                // value, as long as the item is not a hole.
                bool drawClose = (close != 0) || (series.settings.DataType == ChartCashItemSeriesDataType.Relative && !chartScreenData[i].Hole);
                bool drawOpen = (open != 0) || (series.settings.DataType == ChartCashItemSeriesDataType.Relative && !chartScreenData[i].Hole);

                // Items with neither price are skipped, and posX still steps.
                if (!drawClose && !drawOpen)
                {
                    posX -= xScaleForWindow;
                    continue;
                }

                int Y_Close = (int)window.PointsConverter.GetScreenY(close);
                int Y_Open = (int)window.PointsConverter.GetScreenY(open);

                // Screen Y outside −1000 to 10000 drops the item, which keeps extreme coordinates
                // out of GDI+.
                if ((close != 0 && (Y_Close < -1000 || Y_Close > 10000)) ||
                    (drawOpen && (Y_Open < -1000 || Y_Open > 10000)))
                {
                    posX -= xScaleForWindow;
                    continue;
                }

                // Same center as in DrawCandle. A one-pixel bar uses posX alone, without the left
                // indent.
                int x = (int)(posX + leftBorder + barW / 2);

                if (barW == 1)
                    x = (int)posX;

                if (drawClose)
                    points.Add(new Point(x, Y_Close));
                // Open points are kept only for one-tick data.
                if (drawOpen && tmpAggreation == Period.TICK1)
                    pointsOnlyClosePrice.Add(new Point(x, Y_Open));

                // Records the index of the last close point added. Scanning right to left, the
                // leftmost matching column wins. When there is no hit and hover is still enabled,
                // the previous index is kept.
                if (this.IsMouseOverRectangle(x, barW) && (selectedBarNeedsToBeHighlighted))
                    this.selectedBarIndex = points.Count - 1;
                else if (this.isHoverDisabled)
                    this.selectedBarIndex = -1;

                if (this.ChartDrawingType == ChartDrawingType.Dot || this.ChartDrawingType == ChartDrawingType.DotLine)
                {
                    if (drawClose)
                    {
                        // Each dot is centered on its close point, and the flag is true for a down
                        // bar.
                        rects.Add(new Rectangle(x - dotSize / 2, Y_Close - dotSize / 2, dotSize, dotSize));
                        rectsDots.Add(open > close);
                    }
                }
                else if (this.ChartDrawingType == ChartDrawingType.Area)
                {
                    // Area keeps a single reference point at the smallest Y, the highest close on
                    // screen. For example, closes at Y 300, 250 and 270 leave the point at 250.
                    if (pointsOnlyClosePrice.Count == 0)
                        pointsOnlyClosePrice.Add(new Point(x, Y_Close));
                    else if (Y_Close < pointsOnlyClosePrice[0].Y)
                        pointsOnlyClosePrice[0] = new Point(x, Y_Close);
                }
                posX -= xScaleForWindow;
            }

            // Draws the last or only segment, with the hovered index.
            this.DrawArea(gr, window, points, pointsOnlyClosePrice, tmpAggreation, rects, rectsDots, dotSize, this.selectedBarIndex);

            // Clusters are drawn over the line when the width allows either cluster mode, except
            // in overlay windows.
            if (this.chart.VolumeAnalysisRenderersSet.ClusterCanOnlyImbalanceDraw(barW) || this.chart.VolumeAnalysisRenderersSet.ClusterCanFullDraw(barW))
            {
                if (!(window is ChartOverlayWindow))
                {
                    posX = tmppos;
                    this.chart.VolumeAnalysisRenderersSet.ClusterChartRenderer.Draw(gr, window, xScaleForWindow, posX, leftBorder, barW, series, this.barsUpBorderColorPen.Color, this.barsDownBorderColorPen.Color, this.barsHiLowColorPen.Color);
                }
            }
        }

        private void DrawForest(Graphics gr, ChartWindow window, int xScaleForWindow, double posX, int leftBorder, int barW, ChartCashItemSeries series, bool selectedBarNeedsToBeHighlighted)
        {
            // Forest bars are vertical lines from a horizontal baseline at the latest known close
            // to each item's close.
            List<ChartCashItemSeriesCacheScreenData> chartScreenData = series.ChartScreenData;

            // Scans back from the newest item until a non-zero close is found; when there is none,
            // close stays 0 and the baseline is placed at price 0.
            double close = 0;
            for (int i = chartScreenData.Count - 1; i > 0 && close == 0; i--)
                close = chartScreenData[i].Close;

            // The baseline is drawn across the client area only when its Y is in the accepted
            // range. The bars use that Y either way.
            int yPosBottom = (int)window.PointsConverter.GetScreenY(close);
            if (yPosBottom >= -1000 && yPosBottom <= 10000)
                gr.DrawLine(this.barsHiLowColorPen, window.ClientRectangle.Left, yPosBottom, window.ClientRectangle.Right, yPosBottom);

            // Must come before the pens are built, because the forest pens copy the brush this
            // call replaces.
            this.GetRectangleForLpoDrawing(yPosBottom, window);

            // Both pens carry the gradient brush, so bar color follows their distance from the
            // baseline.
            Pen barspen = this.GetPenWithProcessedLineWidth(window, this.barsForestPen);
            Pen barspenAlpha = this.GetPenWithProcessedLineWidth(window, this.barsForestPen, highlightAlphaValue);

            for (int i = chartScreenData.Count - 1; i >= 0; i--)
            {
                double close2 = chartScreenData[i].Close;
                // A zero close means no data and leaves the slot empty.
                if (close2 == 0)
                {
                    posX -= xScaleForWindow;
                    continue;
                }

                int Y_Close = (int)window.PointsConverter.GetScreenY(close2);

                if (close2 != 0)
                {
                    if (Y_Close < -1000 || Y_Close > 10000)
                    {
                        posX -= xScaleForWindow;
                        continue;
                    }
                }

                // Center column, computed the same way as in DrawLine.
                int x = (int)(posX + leftBorder + barW / 2);

                if (barW == 1)
                    x = (int)posX;

                // A hovered bar gets a filled band from the baseline to its close. The top of the
                // band is whichever of the two is higher on screen.
                if (this.IsMouseOverRectangle(x, barW) && (selectedBarNeedsToBeHighlighted))
                {
                    // For example, a baseline at Y 300 and a close at Y 250 give a band from 250
                    // with height 50; a close at Y 340 gives a band from 300 with height 40.
                    if (Y_Close < yPosBottom)
                        gr.FillRectangle(barspenAlpha.Brush, new Rectangle(x - barW / 2, Y_Close, barW, Math.Abs(yPosBottom - Y_Close)));
                    else
                        gr.FillRectangle(barspenAlpha.Brush, new Rectangle(x - barW / 2, yPosBottom, barW, Math.Abs(yPosBottom - Y_Close)));
                }

                // Draws every bar, hovered or not, from the baseline to the close.
                gr.DrawLine(barspen, x, yPosBottom, x, Y_Close);

                posX -= xScaleForWindow;
            }
        }

        private void DrawPointsAndFigures(Graphics gr, ChartWindow window, int xScaleForWindow, double posX, int leftBorder, int barW, ChartCashItemSeries series)
        {
            // Nothing is drawn unless the chart uses points-and-figures aggregation, whose box
            // size steps the marks.
            HistoryAggregationPointsAndFigures aggregation = this.chart.Model.Aggregation as HistoryAggregationPointsAndFigures;
            if (aggregation == null)
                return;
            double tmppos = posX;
            ChartCashItemSeriesCacheScreenDataStorage chartScreenData = series.ChartScreenData;
            // Prefers the series' own symbol and falls back to the chart model's symbol for tick
            // math.
            Symbol symbol = series?.CashItem?.historicalData?.Symbol;
            if (symbol == null)
                symbol = this.chart.Model.Symbol;
            // Half a box, in the tick units CalculatePrice takes, so each mark is centered between
            // box edges.
            double halfOfBoxSize = aggregation.BoxSize / 2.0;
            string subType = null;
            bool isReversal = false;
            for (int i = chartScreenData.Count - 1; i >= 0; i--)
            {
                ChartCashItemSeriesCacheScreenData data = chartScreenData[i];
                double from = data.Open;
                double to = data.Close;

                // Only items whose history entry carries the reversal-count key are drawn; every
                // other item just gives up its slot.
                if (data.HistoryItem != null && data.HistoryItem.TryGetData(MitanoStrings.PF_BaseRenderer_KnownKeys_GetRevCnt(), out subType))
                {
                    // Marks per column: the tick distance from open to close divided by the box
                    // size, plus one. The division is in integers, so 35 ticks with a box of 10
                    // give 3 + 1 = 4 marks.
                    int revertCount = (int)Math.Abs(this.GetPricesRealDiff(symbol, from, to, series.settings)) / aggregation.BoxSize + 1;
                    // When the key's value matches, the column rises: crosses in the up color, one
                    // box higher at each step. Otherwise it falls: circles in the down color.
                    if (subType == MitanoStrings.PF_BaseRenderer_KnownKeys_KValue())
                    {
                        // With Absolute data, an open of 100, a 0.01 tick and a box of 10 ticks,
                        // the first box runs from 99.95 to 100.05 and the next from 100.05 to
                        // 100.15.
                        double nextOpenTmp = this.CalculatePriceWithDataConverter(symbol, from, -halfOfBoxSize, series.settings);
                        double nextOpen = this.CalculatePriceWithDataConverter(symbol, nextOpenTmp, aggregation.BoxSize, series.settings);

                        for (int k = 0; k < revertCount; k++)
                        {
                            // Screen Y of the current box's lower and upper edges.
                            int realOpen = (int)window.PointsConverter.GetScreenY(nextOpenTmp);
                            int realClose = (int)window.PointsConverter.GetScreenY(nextOpen);

                            // The first box of a reversal column is drawn as the opposite mark, a
                            // circle in the down color, at its lower edge.
                            if (k == 0 && data.HistoryItem.TryGetData(MitanoStrings.PF_BaseRenderer_KnownKeys_GetIsReversal(), out isReversal) && isReversal == true)
                            {
                                this.DrawSingleCircle(gr, true, barsDownBorderColorPen, xScaleForWindow, (int)posX, realOpen);
                            }
                            else
                            {
                                this.DrawSingleCircle(gr, false, barsUpBorderColorPen, xScaleForWindow, (int)posX, realClose);
                            }

                            // Slides the box up by one box size for the next mark.
                            nextOpenTmp = nextOpen;
                            nextOpen = this.CalculatePriceWithDataConverter(symbol, nextOpenTmp, aggregation.BoxSize, series.settings);
                        }
                    }
                    else
                    {
                        // Falling column: starts half a box above the open and moves down one box
                        // at each step.
                        double nextOpenTmp = this.CalculatePriceWithDataConverter(symbol, from, halfOfBoxSize, series.settings);
                        double nextOpen = this.CalculatePriceWithDataConverter(symbol, nextOpenTmp, -aggregation.BoxSize, series.settings);

                        for (int k = 0; k < revertCount; k++)
                        {
                            int realOpen = (int)window.PointsConverter.GetScreenY(nextOpenTmp);
                            int realClose = (int)window.PointsConverter.GetScreenY(nextOpen);

                            // The first box of a falling reversal column is drawn as a cross in
                            // the up color.
                            if (k == 0 && data.HistoryItem.TryGetData(MitanoStrings.PF_BaseRenderer_KnownKeys_GetIsReversal(), out isReversal) && isReversal == true)
                            {
                                this.DrawSingleCircle(gr, false, barsUpBorderColorPen, xScaleForWindow, (int)posX, realOpen);
                            }
                            else
                            {
                                // Other boxes get circles in the down color at the lower edge.
                                this.DrawSingleCircle(gr, true, barsDownBorderColorPen, xScaleForWindow, (int)posX, realClose);
                            }
                            nextOpenTmp = nextOpen;
                            nextOpen = this.CalculatePriceWithDataConverter(symbol, nextOpenTmp, -aggregation.BoxSize, series.settings);
                        }
                    }
                }

                posX -= xScaleForWindow;
            }

            if (this.chart.VolumeAnalysisRenderersSet.ClusterCanOnlyImbalanceDraw(barW) || this.chart.VolumeAnalysisRenderersSet.ClusterCanFullDraw(barW))
            {
                if (!(window is ChartOverlayWindow))
                {
                    posX = tmppos;
                    this.chart.VolumeAnalysisRenderersSet.ClusterChartRenderer.Draw(gr, window, xScaleForWindow, posX, leftBorder, barW, series, this.barsUpBorderColorPen.Color, this.barsDownBorderColorPen.Color, barsHiLowColorPen.Color);
                }
            }
        }

        /// <summary>
        /// Draws one mark in a slot whose left edge is posX: a circle when drawFilledCircle is
        /// true, otherwise an X. At scales 1 and 2 either mark is a single pixel.
        /// </summary>
        private void DrawSingleCircle(Graphics gr, bool drawFilledCircle, Pen currentPen, int xScaleForWindow, int posX, int posY)
        {
            if (drawFilledCircle)
            {
                if (xScaleForWindow == 1)
                    gr.FillRectangle(currentPen.Brush, posX, posY, 1, 1);
                else if (xScaleForWindow == 2)
                    gr.FillRectangle(currentPen.Brush, posX, posY, 1, 1);
                else if (xScaleForWindow == 3)
                    gr.DrawEllipse(currentPen, posX, posY - 1, xScaleForWindow - 1, -xScaleForWindow + 1);
                else
                {
                    // The inset is 1 pixel up to scale 8 and 2 beyond. At scale 12 the ellipse
                    // starts at posX+2 and posY−2, with width 8 and height −8.
                    int clearDefaultRadius = xScaleForWindow <= 8 ? 1 : 2;
                    gr.DrawEllipse(currentPen, posX + clearDefaultRadius, posY - clearDefaultRadius, xScaleForWindow - 2 * clearDefaultRadius, -xScaleForWindow + 2 * clearDefaultRadius);
                }
            }
            else
            {
                if (xScaleForWindow == 1)
                    gr.FillRectangle(currentPen.Brush, posX, posY, 1, 1);
                else if (xScaleForWindow == 2)
                    gr.FillRectangle(currentPen.Brush, posX, posY, 1, 1);
                else if (xScaleForWindow == 3)
                {
                    // At scale 3 the cross is two 3-pixel diagonals from posX, posY.
                    gr.DrawLine(currentPen, posX, posY, posX + xScaleForWindow - 1, posY + xScaleForWindow - 1);
                    gr.DrawLine(currentPen, posX, posY + xScaleForWindow - 1, posX + xScaleForWindow - 1, posY);
                }
                else
                {
                    // At scale 12 the cross diagonals run from posX+2, posY+2 to posX+10, posY+10
                    // and between the other two corners.
                    int clearDefaultRadius = xScaleForWindow <= 8 ? 1 : 2;
                    gr.DrawLine(currentPen, posX + clearDefaultRadius, posY + clearDefaultRadius, posX + xScaleForWindow - clearDefaultRadius, posY + xScaleForWindow - clearDefaultRadius);
                    gr.DrawLine(currentPen, posX + clearDefaultRadius, posY + xScaleForWindow - clearDefaultRadius, posX + xScaleForWindow - clearDefaultRadius, posY + clearDefaultRadius);
                }
            }
        }

        private double CalculatePriceWithDataConverter(Symbol symbol, double price, double ticks, ChartCashItemSeriesSettings settings)
        {
            // A null settings object falls to the Absolute path, which needs only the symbol.
            switch (settings?.DataType ?? ChartCashItemSeriesDataType.Absolute)
            {
                case ChartCashItemSeriesDataType.Relative:
                    // Converts the displayed value back to a real price, moves it by the given
                    // ticks with the symbol, and converts the result back to display space.
                    return settings.relativeDataConverter.Calculate(symbol.CalculatePrice(settings.relativeDataConverter.Revert(price), ticks));
                case ChartCashItemSeriesDataType.Log:
                    return settings.logDataConverter.Calculate(symbol.CalculatePrice(settings.logDataConverter.Revert(price), ticks));
                case ChartCashItemSeriesDataType.Absolute:
                default:
                    return symbol.CalculatePrice(price, ticks);
            }
        }

        private double GetPricesRealDiff(Symbol symbol, double fromPrice, double toPrice, ChartCashItemSeriesSettings settings)
        {
            // Tick distance measured between real prices, so Relative and Log display values do
            // not distort the box count. The caller takes the absolute value.
            switch (settings?.DataType ?? ChartCashItemSeriesDataType.Absolute)
            {
                case ChartCashItemSeriesDataType.Relative:
                    return symbol.CalculateTicks(settings.relativeDataConverter.Revert(fromPrice), settings.relativeDataConverter.Revert(toPrice));
                case ChartCashItemSeriesDataType.Log:
                    return symbol.CalculateTicks(settings.logDataConverter.Revert(fromPrice), settings.logDataConverter.Revert(toPrice));
                case ChartCashItemSeriesDataType.Absolute:
                default:
                    return symbol.CalculateTicks(fromPrice, toPrice);
            }
        }

        private void DrawKagi(Graphics gr, ChartWindow window, int xScaleForWindow, double posX, int leftBorder, int barW, ChartCashItemSeries series, bool selectedBarNeedsToBeHighlighted)
        {
            ChartCashItemSeriesCacheScreenDataStorage chartScreenData = series.ChartScreenData;

            // An empty series draws nothing and skips the cluster layer too.
            if (chartScreenData.Count == 0)
                return;

            double tmppos = posX;
            // Up lines are drawn thicker once slots exceed 4 pixels; an up pen of width 1 becomes
            // width 3.
            int penWidthMultiplier = xScaleForWindow <= 4 ? 1 : 3;
            // Kagi is drawn oldest to newest, so posX first moves to the oldest slot. With 5
            // items, scale 12 and a start of 788 it becomes 740.
            posX -= xScaleForWindow * (chartScreenData.Count - 1);

            // The trend starts down, so the first segments use the down pen until a higher high
            // appears.
            bool isUp = false;
            for (int i = 0; i < chartScreenData.Count; i++)
            {
                ChartCashItemSeriesCacheScreenData cacheItem = chartScreenData[i];
                // The first hole ends the drawing, and later items are not drawn.
                if (cacheItem.Hole)
                    break;

                int Y_Open = (int)window.PointsConverter.GetScreenY(cacheItem.Open);
                int Y_Close = (int)window.PointsConverter.GetScreenY(cacheItem.Close);

                // Left edge of the slot plus the indent, used for the hover test.
                int x = (int)(posX + leftBorder);

                // Extra points
                int Y_Open2 = 0; bool extraPoint = false;
                // A trend change splits the vertical line at the previous item's high or low, so
                // the part beyond that level takes the new color.
                if (i > 0)
                {
                    ChartCashItemSeriesCacheScreenData previousData = chartScreenData[i - 1];
                    // A higher high while trending down flips the trend to up at the previous
                    // high.
                    if (previousData.High < cacheItem.High)
                    {
                        if (isUp == false)
                        {
                            isUp = true;
                            extraPoint = true;
                            Y_Open2 = (int)window.PointsConverter.GetScreenY(previousData.High);
                        }
                    }
                    else if (previousData.Low > cacheItem.Low)
                    {
                        if (isUp)
                        {
                            isUp = false;
                            extraPoint = true;
                            // A lower low while trending up flips the trend to down at the
                            // previous low.
                            Y_Open2 = (int)window.PointsConverter.GetScreenY(previousData.Low);
                        }
                    }
                }

                // The down pen is shared, while the up pen is new each time with the width
                // multiplier applied.
                Pen pen = (isUp) == false ? this.barsDownBorderColorPen : new Pen(this.barsUpBorderColorPen.Color, this.barsUpBorderColorPen.Width * penWidthMultiplier);

                // The hover test spans from the slot's indent to one bar width to its right. A
                // hovered segment gets an alpha-51 fill over its open-close span.
                if ((this.lasMouseLocation.X >= x && this.lasMouseLocation.X <= x + barW) && (selectedBarNeedsToBeHighlighted))
                {
                    Rectangle rect = new Rectangle(x, Math.Min(Y_Open, Y_Close), barW, Math.Abs(Y_Open - Y_Close));
                    gr.FillRectangle(this.GetPenWithProcessedLineWidth(window, pen, backgroundAlphaValue).Brush, rect);
                }

                // The vertical line sits at the slot's middle, measured from posX without the
                // indent. For example, posX 740 with scale 12 gives 746.
                int cen = (int)(posX + xScaleForWindow / 2.0);

                if (extraPoint)
                {
                    // The previous trend's pen draws from the open to the turning level, and the
                    // current pen draws from there to the close.
                    Pen pen2 = (isUp) == true ? this.barsDownBorderColorPen : new Pen(this.barsUpBorderColorPen.Color, this.barsUpBorderColorPen.Width * penWidthMultiplier);

                    gr.DrawLine(pen2, cen, Y_Open, cen, Y_Open2);
                    gr.DrawLine(pen, cen, Y_Open2, cen, Y_Close);
                }
                else
                {
                    gr.DrawLine(pen, cen, Y_Open, cen, Y_Close);
                }

                // Connects this line to the next slot's line along the close level, unless the
                // next item is a hole.
                if (i < chartScreenData.Count - 1)
                {
                    if (chartScreenData[i + 1].Hole == false)
                    {
                        // Extends the connector by half the pen width at each end so thick lines
                        // join. A width of 3 extends it by 1 on each side.
                        int penWidthRemains = (int)(pen.Width / 2);
                        gr.DrawLine(pen, cen + xScaleForWindow + penWidthRemains, Y_Close, cen - penWidthRemains, Y_Close);
                    }
                }

                // Moves right to the next newer slot.
                posX += xScaleForWindow;
            }

            if (this.chart.VolumeAnalysisRenderersSet.ClusterCanOnlyImbalanceDraw(barW) || this.chart.VolumeAnalysisRenderersSet.ClusterCanFullDraw(barW))
            {
                if (!(window is ChartOverlayWindow))
                {
                    posX = tmppos;
                    this.chart.VolumeAnalysisRenderersSet.ClusterChartRenderer.Draw(gr, window, xScaleForWindow, posX, leftBorder, barW, series, this.barsUpBorderColorPen.Color, this.barsDownBorderColorPen.Color, barsHiLowColorPen.Color);
                }
            }
        }

        /// <summary>
        /// An event handler of mouse move serves to select the bar under cursor by hovering.
        /// </summary>
        public override bool ProcessMouseMove(TradingPlatform.BusinessLayer.Chart.ChartMouseNativeEventArgs e)
        {
            // A plain move ends a drag, so hover highlighting can come back.
            this.isDragging = false;
            // Only stored here; it takes effect in the next Draw.
            this.lasMouseLocation = e.Location;
            return base.ProcessMouseMove(e);
        }

        /// <summary>
        /// An event handler of mouse drag serves to disallow selection of the bar under cursor when a user drags the chart.
        /// </summary>
        public override bool ProcessChartDragging(TradingPlatform.BusinessLayer.Chart.ChartMouseNativeEventArgs e)
        {
            // Disables hover highlighting until the next plain mouse move.
            this.isDragging = true;
            return base.ProcessChartDragging(e);
        }

        /// <summary>
        /// Find min / max prices to render this kind of chart.
        /// </summary>
        public override bool FindMinMax(out double min, out double max, ChartWindow window)
        {
            // Sentinel values; when the series is not a cash-item series the method returns false
            // with them unchanged.
            min = double.MaxValue;
            max = double.MinValue;

            ChartCashItemSeries series = this.Series as ChartCashItemSeries;
            if (series == null)
                return false;

            // In auto-centered mode the range is symmetric around the latest non-hole item.
            if (window.ScaleBehavior == ChartWindowScaleBehavior.AutoCentered && series.ChartScreenData.Count > 0)
            {
                // LastOrDefault(predicate) gives null when every item is a hole; the null check
                // after it handles that case.
                ChartCashItemSeriesCacheScreenData lastItem = series.ChartScreenData.LastOrDefault(_ => !_.Hole);
                if (lastItem != null)
                {
                    // The midpoint of that item's open and close; both branches of the condition
                    // compute the same value.
                    double mid = series.CashItem.historicalData.Aggregation.GetPeriod == Period.TICK1 ? (lastItem.Open + lastItem.Close) / 2 : (lastItem.Open + lastItem.Close) / 2;

                    // Half-range is the larger distance from the midpoint to the series' high or
                    // low. A midpoint of 100 with a high of 110 and a low of 95 gives 10, so the
                    // range is 90 to 110.
                    double range = Math.Max(series.ChartScreenData.MaxHigh - mid, mid - series.ChartScreenData.MinLow);
                    min = mid - range;
                    max = mid + range;
                }
            }
            else
            {
                // Otherwise the range is simply the series' lowest low to highest high.
                min = series.ChartScreenData.MinLow;
                max = series.ChartScreenData.MaxHigh;

                if (this.chart.VolumeAnalysisRenderersSet.ClusterChartRenderer.Visible)
                {
                    // A visible cluster renderer may ask for extra room, which is added above the
                    // highest price only.
                    double? additionalScreenHeight = this.chart.VolumeAnalysisRenderersSet.ClusterChartRenderer.GetAdditionalScreenHeight();

                    if (additionalScreenHeight != null)
                    {
                        max += additionalScreenHeight.Value;
                    }
                }
            }

            return true;
        }

        /// <summary>
        /// Calculates the bar width and the left indent of a bar for the current horizontal scale of the window.
        /// </summary>
        public static void ProcessBarWidth(ChartWindow window, out int barW, out int leftBorder, bool clusterMode = false)
        {
            // Truncates the scale to whole pixels, then maps it to a bar width and left indent
            // that leave a gap between neighbouring bars.
            int xScaleForWindow = (int)window.XScale;
            barW = 1;
            leftBorder = 0;

            // Listed scales use fixed values. For example, 12 gives indent 3 and width 7, which
            // leaves 2 pixels free on the right of the 12-pixel slot.
            switch (xScaleForWindow)
            {
                case 0:
                    barW = 1;
                    break;
                case 1:
                    barW = 1;
                    break;
                case 2:
                    barW = 1;
                    leftBorder = 1;
                    break;
                case 3:
                    barW = 3;
                    break;
                case 4:
                    barW = 3;
                    leftBorder = 1;
                    break;
                case 5:
                    leftBorder = 1;
                    barW = 3;
                    break;
                case 6:
                    leftBorder = 2;
                    barW = 3;
                    break;
                case 8:
                    leftBorder = 2;
                    barW = 5;
                    break;
                case 12:
                    leftBorder = 3;
                    barW = 7;
                    break;
                case 16:
                    leftBorder = 4;
                    barW = 9;
                    break;
                case 25:
                    leftBorder = 4;
                    barW = 17;
                    break;
                case 50:
                    leftBorder = 6;
                    barW = 39;
                    break;
                case 100:
                    leftBorder = 6;
                    barW = 89;
                    break;
                case 200:
                    leftBorder = 6;
                    barW = 189;
                    break;
                // Other scales below 50: an even scale gives width scale−1 with no indent, so 10
                // gives 9. An odd scale gives indent 1 and width scale−2, so 11 gives 9.
                default:
                    // From 50 up, the indent is 5. An even scale gives width scale−9, so 60 gives
                    // 51. An odd scale gives width scale−10, so 75 gives 65.
                    if (xScaleForWindow < 50)
                    {
                        if (xScaleForWindow % 2 == 0)
                        {
                            barW = xScaleForWindow - 1;
                        }
                        else
                        {
                            leftBorder = 1;
                            barW = xScaleForWindow - 2;
                        }
                    }
                    else if (xScaleForWindow % 2 == 0)
                    {
                        leftBorder = 5;
                        barW = xScaleForWindow - 9;
                    }
                    else
                    {
                        leftBorder = 5;
                        barW = xScaleForWindow - 10;
                    }
                    break;
            }

            // Cluster mode ignores the table: the bar fills the truncated scale and has no indent.
            if (clusterMode)
            {
                barW = (int)window.XScale;
                leftBorder = 0;
            }
        }

        private static bool CropY(Rectangle clientRectangle, ref int Y_1, ref int Y_2, ref int Y_3, ref int Y_4)
        {
            // The parameters are, in order, the close level, the open level, the high and the low;
            // screen Y grows downward.
            int top = clientRectangle.Top;
            int bot = clientRectangle.Bottom;

            // Untouched and accepted when the whole high-low range is inside the area.
            if (Y_3 < top || Y_4 > bot)
            {
                // The low above the top or the high below the bottom means nothing is visible, so
                // the bar is skipped.
                if (Y_4 < top || Y_3 > bot)
                    // Skip complitly
                    return false;

                // Crop upper Wick
                if (Y_1 >= top || Y_2 >= top)
                {
                    // The body ends are clamped to the top only when at least one of them is at or
                    // below it; when both are above the top, neither is changed.
                    if (Y_1 < top)
                        Y_1 = top;
                    if (Y_2 < top)
                        Y_2 = top;
                }
                // With a top of 0, a high of −50 becomes 0; a close level of −10 also becomes 0
                // when the open level is inside.
                if (Y_3 < top)
                    Y_3 = top;

                // Body ends and low are clamped to the bottom edge unconditionally.
                if (Y_1 > bot)
                    Y_1 = bot;
                if (Y_2 > bot)
                    Y_2 = bot;
                if (Y_4 > bot)
                    Y_4 = bot;
            }

            return true;
        }

        private void GetRectangleForLpoDrawing(int yPosBottom, ChartWindow window)
        {
            // The gradient spans the full price range FindMinMax reports, so it does not depend on
            // which bars are on screen.
            this.FindMinMax(out double min, out double max, window);
            // mid holds the screen Y of the maximum, the top, and high holds the Y of the minimum,
            // the bottom.
            float mid = (float)window.PointsConverter.GetScreenY(max);
            float high = (float)window.PointsConverter.GetScreenY(min);

            // A new brush over that span, taking the previous brush's end colors; the blend
            // applied next sets the colors that are drawn.
            this.barsForestBrush = new LinearGradientBrush(new PointF(0, mid), new PointF(0, high), this.barsForestBrush.LinearColors[0], this.barsForestBrush.LinearColors[1]);

            // Fraction of the span where the baseline lies. A top at 50, a bottom at 450 and a
            // baseline at 250 give (250−50)/400 = 0.5.
            this.barsForestBrushInterpolationColors.Positions[1] = (yPosBottom - mid) / (high - mid);
            // The same position array is changed in place and assigned again, so the middle stop
            // follows the baseline on each pass.
            this.barsForestBrush.InterpolationColors = this.barsForestBrushInterpolationColors;
            // The forest pen is repointed to the new brush, so pens built from it afterwards get
            // the updated gradient.
            this.barsForestPen.Brush = this.barsForestBrush;
        }

        private Pen GetPenWithProcessedLineWidth(ChartWindow window, Pen pen, int setColor = -1)
        {
            // Returns a new pen each call, sized for the current scale; the source pen is not
            // changed.
            int xScaleForWindow = (int)window.XScale;

            // Starts from the source pen's width, which every case below keeps unless it sets a
            // new one.
            float lineWidth = pen.Width;
            Pen myPen = null;
            // Bar and Area use LineWidth capped by the slot width; for example, scale 1 with
            // LineWidth 2 gives 1.
            if (this.ChartDrawingType == ChartDrawingType.Bar || this.ChartDrawingType == ChartDrawingType.Area)
            {
                if (xScaleForWindow < this.LineWidth)
                    lineWidth = xScaleForWindow;
                else
                    lineWidth = this.LineWidth;
            }
            else
            {
                // Below scale 16 the source width is kept. From 16 to 25, Candle and Mitano get 1
                // and other styles 2. From 50 to 200 the width is 3. Scales from 26 to 49 and
                // above 200 keep the source width.
                if (xScaleForWindow < 16)
                    myPen = pen;
                else if (16 <= xScaleForWindow && xScaleForWindow <= 25)
                {
                    if (this.ChartDrawingType == ChartDrawingType.Candle || this.ChartDrawingType == ChartDrawingType.Mitano)
                        lineWidth = 1;
                    else
                        lineWidth = 2;
                }
                else if (50 <= xScaleForWindow && xScaleForWindow <= 200)
                    lineWidth = 3;
            }

            // Forest pens keep the source pen's brush so the gradient carries over, at the
            // computed width.
            if (this.ChartDrawingType == ChartDrawingType.Forest)
                return myPen = new Pen(pen.Brush, lineWidth);

            // A non-negative setColor replaces the color's alpha, for example 51, 127 or 153; the
            // default −1 keeps the source color as is.
            if (setColor > -1)
                myPen = new Pen(Color.FromArgb(setColor, pen.Color), lineWidth);
            else
                myPen = new Pen(pen.Color, lineWidth);

            return myPen;
        }

        #region Settings

        /// <summary>
        /// Returns collection of settings which is used by the platform to show settings dialog.
        /// </summary>
        /// <returns>Collection of settings.</returns>
        public override IList<SettingItem> Settings
        {
            get
            {
                // Drawing type
                List<SelectItem> styles = new List<SelectItem>();
                // Offers only the styles the chart model allows. Each entry's value is the style's
                // integer code.
                foreach (ChartDrawingType value in this.chart.Model.GetAllowedStyles())
                {
                    styles.Add(new SelectItem(value.GetDescription(), (int)value) { Text = loc._(value.GetDescription(), null, MitanoStrings.PF_LineSeriesRenderer_BRISCP_KnownCategories_General()) });
                }

                // Body colors are shown only for Candle, Mitano and HL. A style the model does not
                // allow turns into a null entry in the relation.
                SettingItemRelationVisibility comboBarRelation = new SettingItemRelationVisibility(
                                MitanoStrings.PF_LineSeriesRenderer_BRISCP_KnownProperty_gStyle(),
                                styles.FirstOrDefault(_ => (ChartDrawingType)_.Value == ChartDrawingType.Candle),
                                styles.FirstOrDefault(_ => (ChartDrawingType)_.Value == ChartDrawingType.Mitano),
                                styles.FirstOrDefault(_ => (ChartDrawingType)_.Value == ChartDrawingType.HL)
                                );

                // Wick colors are shown only for Candle.
                SettingItemRelationVisibility comboWickRelation = new SettingItemRelationVisibility(
                                MitanoStrings.PF_LineSeriesRenderer_BRISCP_KnownProperty_gStyle(),
                                styles.FirstOrDefault(_ => (ChartDrawingType)_.Value == ChartDrawingType.Candle)
                                );

                // Decides whether one of the three line-color settings is shown. The style must be
                // Line or Area, and the aggregation must match the requested kind.
                Func<IDictionary<SettingItem, IEnumerable<Object>>, RelationSettingLineType, bool> needShow = (items, mustShrowOn) =>
                {
                    bool needShowLine = false;

                    // Gets the kind derived from the chart's aggregation, once for each matching
                    // parent entry; only membership is checked, so repeats are harmless.
                    List<RelationSettingLineType> shrowOn = new List<RelationSettingLineType>();

                    foreach (var item in items)
                    {
                        // Every parent value is cast to SelectItem before its name is checked.
                        IComparable curValue = (IComparable)((SelectItem)item.Key.Value).Value;
                        // The aggregation kind is read from the chart model, not from the setting
                        // value. It is derived for the value-key entry, or for every entry when
                        // the dictionary has no value key.
                        if (item.Key.Name == MitanoStrings.PF_LineSeriesRenderer_BRISCP_KnownProperty_GetValue() || items.Keys.FirstOrDefault(_ => _.Name == MitanoStrings.PF_LineSeriesRenderer_BRISCP_KnownProperty_GetValue()) == null)
                        {
                            // Tick aggregation with BidAsk history gives BidAsk, any other tick
                            // aggregation gives OneTickLast, and anything else gives Normal.
                            HistoryAggregationTick agrTick = this.chart.Model.Aggregation as HistoryAggregationTick;
                            if (agrTick != null)
                                shrowOn.Add(agrTick.HistoryType == HistoryType.BidAsk ? RelationSettingLineType.BidAsk : RelationSettingLineType.OneTickLast);
                            else
                                shrowOn.Add(RelationSettingLineType.Normal);
                        }

                        // The style entry alone decides the Line or Area part of the test.
                        if (item.Key.Name == MitanoStrings.PF_LineSeriesRenderer_BRISCP_KnownProperty_gStyle())
                        {
                            needShowLine = (ChartDrawingType)curValue == ChartDrawingType.Area || (ChartDrawingType)curValue == ChartDrawingType.Line;
                        }
                    }

                    return needShowLine && shrowOn.Contains(mustShrowOn);
                };

                // The normal line color depends on the same two parents as the other line colors,
                // and is shown only for Normal aggregation.
                SettingItemRelation lineColorRelation = new SettingItemRelation(
                    new Dictionary<string, IEnumerable<object>>
                    {
                        { MitanoStrings.PF_LineSeriesRenderer_BRISCP_KnownProperty_GetValue(), new List<object>() },
                        { MitanoStrings.PF_LineSeriesRenderer_BRISCP_KnownProperty_gStyle(), new List<object>() }
                    },
                    relationParameters =>
                    {
                        relationParameters.DependentItem.Visible = needShow(relationParameters.RelationValuesByParentItem, RelationSettingLineType.Normal);
                        return true;
                    });

                // Bid/ask colors are shown only for Line or Area on BidAsk tick aggregation.
                SettingItemRelation bidAskColorRelation = new SettingItemRelation(
                    new Dictionary<string, IEnumerable<object>>
                    {
                        { MitanoStrings.PF_LineSeriesRenderer_BRISCP_KnownProperty_GetValue(), new List<object>() },
                        { MitanoStrings.PF_LineSeriesRenderer_BRISCP_KnownProperty_gStyle(), new List<object>() }
                    },
                    relationParameters =>
                    {
                        relationParameters.DependentItem.Visible = needShow(relationParameters.RelationValuesByParentItem, RelationSettingLineType.BidAsk);
                        return true;
                    });

                // The one-tick line color is shown only for Line or Area on non-BidAsk tick
                // aggregation.
                SettingItemRelation tickLastColorRelation = new SettingItemRelation(
                    new Dictionary<string, IEnumerable<object>>
                    {
                        { MitanoStrings.PF_LineSeriesRenderer_BRISCP_KnownProperty_GetValue(), new List<object>() },
                        { MitanoStrings.PF_LineSeriesRenderer_BRISCP_KnownProperty_gStyle(), new List<object>() }
                    },
                    relationParameters =>
                    {
                        relationParameters.DependentItem.Visible = needShow(relationParameters.RelationValuesByParentItem, RelationSettingLineType.OneTickLast);
                        return true;
                    });

                // The solid price color is shown only for Area.
                SettingItemRelationVisibility solidPriceRelation = new SettingItemRelationVisibility(
                                MitanoStrings.PF_LineSeriesRenderer_BRISCP_KnownProperty_gStyle(),
                                styles.FirstOrDefault(_ => (ChartDrawingType)_.Value == ChartDrawingType.Area)
                                );

                // The base settings come first and this renderer's items are added to them.
                IList<SettingItem> settings = base.Settings;

                SelectItem selectedStyle;
                // When the current style is not allowed, the first allowed style is preselected,
                // or null when none is allowed.
                if (styles.Any(_ => (int)_.Value == (int)this.ChartDrawingType))
                    selectedStyle = styles.GetItemByValue((int)this.ChartDrawingType);
                else
                    selectedStyle = styles.FirstOrDefault();

                settings.Add(new SettingItemSelectorLocalized(
                            MitanoStrings.PF_LineSeriesRenderer_BRISCP_KnownProperty_gStyle(),
                            selectedStyle,
                            styles,
                            0)
                {
                    Text = loc._(MitanoStrings.PF_LineSeriesRenderer_BRISCP_KnownCategories_Style(), null, MitanoStrings.PF_LineSeriesRenderer_BRISCP_KnownCategories_General())
                });

                // Body colors come from the opaque brushes, not the translucent copies.
                settings.Add(new SettingItemPairColor(
                            MitanoStrings.PF_LineSeriesRenderer_BRISCP_KnownProperty_gColors(),
                            new PairColor(this.BarsUpColorBrush.Color, this.BarsDownColorBrush.Color, loc._(MitanoStrings.GenericDataSeriesRenderer_KnownUpDownLabel_GetUp(), null, MitanoStrings.PF_LineSeriesRenderer_BRISCP_KnownCategories_General()), loc._(MitanoStrings.GenericDataSeriesRenderer_KnownUpDownLabel_GetDown(), null, MitanoStrings.PF_LineSeriesRenderer_BRISCP_KnownCategories_General())),
                            20)
                {
                    Text = loc._(MitanoStrings.PF_LineSeriesRenderer_BRISCP_KnownProperty_gColorBody(), null, MitanoStrings.PF_LineSeriesRenderer_BRISCP_KnownCategories_General()),
                    Relation = comboBarRelation
                });

                // Border colors are shown for the listed candle, bar, dot-line, points-and-figures
                // and Kagi styles.
                settings.Add(new SettingItemPairColor(
                            MitanoStrings.PF_LineSeriesRenderer_BRISCP_KnownProperty_gColorBorders(),
                            new PairColor(this.barsUpBorderColorPen.Color, this.barsDownBorderColorPen.Color, loc._(MitanoStrings.GenericDataSeriesRenderer_KnownUpDownLabel_GetUp(), null, MitanoStrings.PF_LineSeriesRenderer_BRISCP_KnownCategories_General()), loc._(MitanoStrings.GenericDataSeriesRenderer_KnownUpDownLabel_GetDown(), null, MitanoStrings.PF_LineSeriesRenderer_BRISCP_KnownCategories_General())),
                            30)
                {
                    Text = loc._(MitanoStrings.PF_LineSeriesRenderer_BRISCP_KnownProperty_gColorBordersText(), null, MitanoStrings.PF_LineSeriesRenderer_BRISCP_KnownCategories_General()),
                    Relation = new SettingItemRelationVisibility(
                        MitanoStrings.PF_LineSeriesRenderer_BRISCP_KnownProperty_gStyle(),
                        styles.FirstOrDefault(_ => (ChartDrawingType)_.Value == ChartDrawingType.Candle),
                        styles.FirstOrDefault(_ => (ChartDrawingType)_.Value == ChartDrawingType.Mitano),
                        styles.FirstOrDefault(_ => (ChartDrawingType)_.Value == ChartDrawingType.Bar),
                        styles.FirstOrDefault(_ => (ChartDrawingType)_.Value == ChartDrawingType.HLC),
                        styles.FirstOrDefault(_ => (ChartDrawingType)_.Value == ChartDrawingType.BarHL),
                        styles.FirstOrDefault(_ => (ChartDrawingType)_.Value == ChartDrawingType.HL),
                        styles.FirstOrDefault(_ => (ChartDrawingType)_.Value == ChartDrawingType.DotLine),
                        styles.FirstOrDefault(_ => (ChartDrawingType)_.Value == ChartDrawingType.PointsAndFigures),
                        styles.FirstOrDefault(_ => (ChartDrawingType)_.Value == ChartDrawingType.Kagi)
                        )
                });

                // Wick colors are edited on the wick pens, which the bid/ask setting also edits.
                settings.Add(new SettingItemPairColor(
                            MitanoStrings.PF_LineSeriesRenderer_BRISCP_KnownProperty_gColorWicks(),
                            new PairColor(this.wickUpBorderColorPen.Color, this.wickDownBorderColorPen.Color, loc._(MitanoStrings.GenericDataSeriesRenderer_KnownUpDownLabel_GetUp(), null, MitanoStrings.PF_LineSeriesRenderer_BRISCP_KnownCategories_General()), loc._(MitanoStrings.GenericDataSeriesRenderer_KnownUpDownLabel_GetDown(), null, MitanoStrings.PF_LineSeriesRenderer_BRISCP_KnownCategories_General())),
                            40)
                {
                    Text = loc._(MitanoStrings.PF_LineSeriesRenderer_BRISCP_KnownProperty_gColorWicksText(), null, MitanoStrings.PF_LineSeriesRenderer_BRISCP_KnownCategories_General()),
                    Relation = comboWickRelation
                });

                // The high-low color is shown for the candle and bar styles that draw a high-low
                // line.
                settings.Add(new SettingItemColor(
                            MitanoStrings.PF_LineSeriesRenderer_BRISCP_KnownProperty_gColorMinMax(),
                            this.barsHiLowColorPen.Color,
                            40)
                {
                    Text = loc._(MitanoStrings.PF_LineSeriesRenderer_BRISCP_KnownProperty_gColorHighLow(), null, MitanoStrings.PF_LineSeriesRenderer_BRISCP_KnownCategories_General()),
                    Relation = new SettingItemRelationVisibility(
                        MitanoStrings.PF_LineSeriesRenderer_BRISCP_KnownProperty_gStyle(),
                        styles.FirstOrDefault(_ => (ChartDrawingType)_.Value == ChartDrawingType.Candle),
                        styles.FirstOrDefault(_ => (ChartDrawingType)_.Value == ChartDrawingType.Mitano),
                        styles.FirstOrDefault(_ => (ChartDrawingType)_.Value == ChartDrawingType.Bar),
                        styles.FirstOrDefault(_ => (ChartDrawingType)_.Value == ChartDrawingType.HLC),
                        styles.FirstOrDefault(_ => (ChartDrawingType)_.Value == ChartDrawingType.BarHL),
                        styles.FirstOrDefault(_ => (ChartDrawingType)_.Value == ChartDrawingType.HL)
                        )
                });

                settings.Add(new SettingItemColor(
                            MitanoStrings.PF_LineSeriesRenderer_BRISCP_KnownProperty_gColorOLast(),
                            this.LineTickLastPen.Color, 40)
                {
                    Text = loc._(MitanoStrings.PF_LineSeriesRenderer_BRISCP_KnownCategories_Aggregation(), null, MitanoStrings.PF_LineSeriesRenderer_BRISCP_KnownCategories_General()),
                    Relation = tickLastColorRelation
                });

                // Bid/ask colors are read from, and later written to, the same two wick pens as
                // the wick colors.
                settings.Add(new SettingItemPairColor(
                            MitanoStrings.PF_LineSeriesRenderer_BRISCP_KnownProperty_gColorBidAsk(),
                            new PairColor(this.wickUpBorderColorPen.Color, this.wickDownBorderColorPen.Color, loc._(MitanoStrings.LineSeriesRenderer_KnownUpDownLabel_GetBid(), null, MitanoStrings.PF_LineSeriesRenderer_BRISCP_KnownCategories_General()), loc._(MitanoStrings.LineSeriesRenderer_KnownUpDownLabel_GetAsk(), null, MitanoStrings.PF_LineSeriesRenderer_BRISCP_KnownCategories_General())),
                            40)
                {
                    Text = loc._(MitanoStrings.PF_LineSeriesRenderer_BRISCP_KnownCategories_Aggregation(), null, MitanoStrings.PF_LineSeriesRenderer_BRISCP_KnownCategories_General()),
                    Relation = bidAskColorRelation
                });

                // The line color comes from the line pen.
                settings.Add(new SettingItemColor(
                            MitanoStrings.PF_LineSeriesRenderer_BRISCP_KnownProperty_gColor(),
                            this.BarsLineColorPen.Color, 40)
                {
                    Text = loc._(MitanoStrings.PF_LineSeriesRenderer_BRISCP_KnownCategories_Aggregation(), null, MitanoStrings.PF_LineSeriesRenderer_BRISCP_KnownCategories_General()),
                    Relation = lineColorRelation
                });

                // Reads the first gradient color, which carries alpha 127 after the color setter
                // has run.
                settings.Add(new SettingItemColor(
                            MitanoStrings.GenericSecondPriceLineSeriesRenderer_ProvideSettings_GetSolidPriceBrushColor(),
                            this.solidPriceColorBrush.LinearColors[0], 40)
                {
                    Text = loc._(MitanoStrings.GenericSecondPriceLineSeriesRenderer_ProvideSettings_GetSolidLineColor(), null, MitanoStrings.PF_LineSeriesRenderer_BRISCP_KnownCategories_General()),
                    Relation = solidPriceRelation
                });

                // The dialog limits the width to 1 through 10; the LineWidth property itself does
                // not.
                settings.Add(new SettingItemInteger(
                            MitanoStrings.GenericSecondPriceLineSeriesRenderer_ProvideSettings_GetSolidLineWidth(), this.LineWidth, 40)
                {
                    Text = loc._(MitanoStrings.GenericSecondPriceLineSeriesRenderer_ProvideSettings_GetSolidLineWidthText(), null, MitanoStrings.PF_LineSeriesRenderer_BRISCP_KnownCategories_General()),
                    Minimum = 1,
                    Maximum = 10,
                    Relation = new SettingItemRelationVisibility(
                        MitanoStrings.PF_LineSeriesRenderer_BRISCP_KnownProperty_gStyle(),
                        styles.FirstOrDefault(_ => (ChartDrawingType)_.Value == ChartDrawingType.Line),
                        styles.FirstOrDefault(_ => (ChartDrawingType)_.Value == ChartDrawingType.Area)
                        )
                });

                // All items are wrapped in one group, and the setter looks up that group first.
                return new List<SettingItem>
            {
                new SettingItemGroup(
                    MitanoStrings.PF_LineSeriesRenderer_BRISCP_KnownProperty_gShow(),
                    settings, 100)
                {
                    Text = loc._(MitanoStrings.PF_LineSeriesRenderer_BRISCP_KnownProperty_gShow(), null, MitanoStrings.PF_LineSeriesRenderer_BRISCP_KnownCategories_General()),
                },
            };
            }

            set
            {
                // Applies values found in the group only; keys that are missing, or that have the
                // wrong setting type, leave the current values alone.
                SettingsHolder sh = new SettingsHolder(value);

                if (sh.TryGetValue(MitanoStrings.PF_LineSeriesRenderer_BRISCP_KnownProperty_gShow(), out SettingItem parent))
                {
                    SettingsHolder ch = new SettingsHolder((IList<SettingItem>)parent.Value);

                    if (ch.TryGetValue(MitanoStrings.PF_LineSeriesRenderer_BRISCP_KnownProperty_gColors(), out SettingItem colorSet)
                        && colorSet is SettingItemPairColor colorUpDown)
                    {
                        // Goes through the properties so the alpha-51 background brushes are
                        // rebuilt too.
                        this.BarsUpColorBrush = new SolidBrush(((PairColor)colorUpDown.Value).Color1);
                        this.BarsDownColorBrush = new SolidBrush(((PairColor)colorUpDown.Value).Color2);
                    }

                    if (ch.TryGetValue(MitanoStrings.PF_LineSeriesRenderer_BRISCP_KnownProperty_gStyle(), out parent) && parent.Value is SelectItem svalue)
                    {
                        // The style change runs as a chart command through the command processor,
                        // not as a direct field write.
                        this.OnChartDrawingTypeChanged((ChartDrawingType)svalue.Value);
                    }

                    if (ch.TryGetValue(MitanoStrings.PF_LineSeriesRenderer_BRISCP_KnownProperty_gColorBorders(), out colorSet)
                        && colorSet is SettingItemPairColor colorUpDown2)
                    {
                        // Recolors the existing pens in place, so their widths and every holder of
                        // them stay as they were.
                        this.barsUpBorderColorPen.Color = ((PairColor)colorUpDown2.Value).Color1;
                        this.barsDownBorderColorPen.Color = ((PairColor)colorUpDown2.Value).Color2;
                    }

                    if (ch.TryGetValue(MitanoStrings.PF_LineSeriesRenderer_BRISCP_KnownProperty_gColorWicks(), out colorSet)
                        && colorSet is SettingItemPairColor colorUpDown3)
                    {
                        this.wickUpBorderColorPen.Color = ((PairColor)colorUpDown3.Value).Color1;
                        this.wickDownBorderColorPen.Color = ((PairColor)colorUpDown3.Value).Color2;
                    }

                    // The high-low pen is recolored in place as well.
                    if (ch.TryGetValue(MitanoStrings.PF_LineSeriesRenderer_BRISCP_KnownProperty_gColorMinMax(), out colorSet)
                        && colorSet is SettingItemColor color)
                    {
                        this.barsHiLowColorPen.Color = (Color)color.Value;
                    }

                    if (ch.TryGetValue(MitanoStrings.PF_LineSeriesRenderer_BRISCP_KnownProperty_gColor(), out colorSet)
                        && colorSet is SettingItemColor color2)
                    {
                        // Replaces the line pen. The Pen(Color) constructor gives width 1, where
                        // ThemeChanged used 2.
                        this.BarsLineColorPen = new Pen((Color)color2.Value);
                    }

                    if (ch.TryGetValue(MitanoStrings.PF_LineSeriesRenderer_BRISCP_KnownProperty_gColorBidAsk(), out colorSet)
                        && colorSet is SettingItemPairColor colorUpDown4)
                    {
                        // Runs after the wick step, so when both are present the bid/ask colors
                        // win on the shared wick pens.
                        this.wickUpBorderColorPen.Color = ((PairColor)colorUpDown4.Value).Color1;
                        this.wickDownBorderColorPen.Color = ((PairColor)colorUpDown4.Value).Color2;
                    }

                    if (ch.TryGetValue(MitanoStrings.PF_LineSeriesRenderer_BRISCP_KnownProperty_gColorOLast(), out colorSet))
                    {
                        // No type test here: the setting's value is cast to Color directly.
                        this.LineTickLastPen = new Pen((Color)colorSet.Value);
                    }

                    if (ch.TryGetValue(MitanoStrings.GenericSecondPriceLineSeriesRenderer_ProvideSettings_GetSolidPriceBrushColor(), out colorSet)
                        && colorSet is SettingItemColor color3)
                    {
                        // Goes through SolidPriceBrushColor, which rebuilds the gradient from
                        // alpha 127 down to transparent.
                        this.SolidPriceBrushColor = (Color)color3.Value;
                    }

                    if (ch.TryGetValue(MitanoStrings.GenericSecondPriceLineSeriesRenderer_ProvideSettings_GetSolidLineWidth(), out colorSet))
                    {
                        // The value is cast to int directly, with no range check here.
                        this.LineWidth = (int)colorSet.Value;
                    }
                }
            }
        }

        /// <summary>
        /// Executes a command which changes the style of <see cref="chart"/>.
        /// </summary>
        protected virtual void OnChartDrawingTypeChanged(ChartDrawingType chartDrawingType)
        {
            // Virtual, so a subclass can change how a style choice from the settings is applied.
            this.chart.CommandProcessor.ExecuteCommand(new ChangeStyleChartCommand(this.chart, chartDrawingType));
        }

        #endregion Settings

        /// <summary>
        /// Releases the chart reference and disposes the series.
        /// </summary>
        public override void Dispose()
        {
            // Clears the chart reference before the series is disposed; a Draw after this point
            // has no chart to read.
            this.chart = null;

            // The series is disposed once and its reference cleared, so a second Dispose skips
            // this block.
            if (this.Series != null)
            {
                this.Series.Dispose();
                this.Series = null;
            }

            // The base class is disposed last, after this renderer's own references are released.
            base.Dispose();
        }
        #endregion
    }
}
