/*
 * Draws and drives the vertical price axis of one chart window: a background, an axis line, tick
 * marks, optional grid lines and formatted price labels, plus a clickable strip at the top that
 * switches the window between automatic and manual scaling. As it renders, Draw recomputes
 * AutoScaleRect and the MinC/MaxC pixel limits, and the mouse handlers read them, so hit tests
 * follow the last drawn layout. A left-button press inside the scale saves the window's visible
 * min and max and sets dragState. Later moves measure the vertical offset from that anchor and
 * then zoom, pan or raise an event, depending on ScaleMovingType, until mouse up clears the drag.
 * The context menu, cursor and tooltip use the same rectangles, and Dispose drops the chart and
 * window references.
 */
using System;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General.Price_scale;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Overlays;
using TradingPlatform.PresentationLayer.Renderers.Chart.Extensions;

#nullable enable

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// Represents a price scale on chart window
    /// </summary>
    public class ChartPriceScaleRenderer : ChartNumberScaleRenderer, ILifeless
    {
        /// <summary>
        /// Minimal width of scale
        /// </summary>
        public const int MIN_WIDTH = 46;

        #region Fields

        /// <summary>
        /// Chart window
        /// </summary>
        private ChartWindow window;

        /// <summary>
        /// Area of the auto scale switcher
        /// </summary>
        private Rectangle autoScaleRect;

        /// <summary>
        /// Changing alignment of scale will determine position of axis indicator
        /// </summary>
        public ChartPriceScaleRendererAlignment Alignment;

        /// <summary>
        /// Maximum limit value to calculate scroll deltas
        /// </summary>
        private double maxC;

        /// <summary>
        /// Minimum limit value to calculate scroll deltas
        /// </summary>
        private double minC;

        /// <summary>
        /// Checkbox flag to determine availability of auto-scale
        /// </summary>
        private bool enableAutoManualScaleSwitcher = true;

        /// <summary>
        /// Changing type of scaling changes available indication
        /// </summary>
        private ChartPriceScaleRendererScaleMovingType defaultScaleMovingType;

        /// <summary>
        /// Cash item series settings
        /// </summary>
        private readonly ChartCashItemSeriesSettings? assignedCashItemSeriesSettings;

        /// <summary>
        /// Chart object
        /// </summary>
        private Chart? chart;

        /// <summary>
        /// Flag that scale is dragging
        /// </summary>
        private 너.ScaleDragState dragState;

        /// <summary>
        /// Initial mouse cursor position. That will be used to calculate move distance during drag
        /// </summary>
        private System.Drawing.Point mousePosition;

        /// <summary>
        /// Checking if mouse cursor is in capture area of this control
        /// </summary>
        private bool initMouse;

        /// <summary>
        /// Maximum boundaries 
        /// </summary>
        private double screenChangedFMaxFloatY;

        /// <summary>
        /// Minimum boundaries 
        /// </summary>
        private double screenChangedFMinFloatY;

        /// <summary>
        /// Representing window scaling regime
        /// </summary>
        private readonly ChartPriceScaleRendererWindowType windowType;

        /// <summary>
        /// String format to draw the scale behavior text
        /// </summary>
        private readonly System.Drawing.StringFormat autoScaleStringFormat;

        /// <summary>
        /// Auto scale behavior
        /// </summary>
        private string autoText;

        /// <summary>
        /// Center scale behavior
        /// </summary>
        private string centerText;

        /// <summary>
        /// Keep in view behavior
        /// </summary>
        private string keepInViewText;

        /// <summary>
        /// Manual scale behavior
        /// </summary>
        private string manualText;

        /// <summary>
        /// Currently selected scale behavior
        /// </summary>
        private string currentScaleBehaviorText;

        /// <summary>
        /// Primary brush for auto button when mouse is hover
        /// </summary>
        private System.Drawing.SolidBrush hoverBackBrush;

        /// <summary>
        /// Primary text brush for auto button when mouse is hover
        /// </summary>
        private System.Drawing.SolidBrush hoverTextBrush;

        /// <summary>
        /// Cached width of the scale
        /// </summary>
        private int cachedWidth;

        /// <summary>
        /// Last instrument name 
        /// </summary>
        private string lastInstrumentName;

        /// <summary>
        /// Changing value
        /// </summary>
        private double changingValue;

        /// <summary>
        /// Calculated delta changes
        /// </summary>
        private double delta;

        #endregion
        /// <summary>
        /// All bar settings
        /// </summary>
        public ChartPriceScaleRendererSettings PriceScaleSettings
        {
            // Returns null when the base settings object is not ChartPriceScaleRendererSettings;
            // the constructor hands the chart's priceScaleRendererSettings to the base, and Draw,
            // CorrectStep and GetPreferredWidth read fonts, brushes and markings from it without a
            // null check.
            get { return settings as ChartPriceScaleRendererSettings; }
            private set { settings = value; }
        }

        /// <summary>
        /// Chart window
        /// </summary>
        public ChartWindow Window
        {
            // Mouse handlers, the context menu, cursor, tooltip and GetPreferredWidth read this
            // property, while Draw uses the window passed in as its argument.
            get { return window; }
            set { window = value; }
        }

        /// <summary>
        /// Area of the auto scale switcher
        /// </summary>
        public System.Drawing.Rectangle AutoScaleRect
        {
            get { return autoScaleRect; }
            private set { autoScaleRect = value; }
        }

        /// <summary>
        /// Maximum limit value to calculate scroll deltas
        /// </summary>
        public double MaxC
        {
            get { return maxC; }
            private set { maxC = value; }
        }

        /// <summary>
        /// Minimum limit value to calculate scroll deltas
        /// </summary>
        public double MinC
        {
            get { return minC; }
            private set { minC = value; }
        }

        /// <summary>
        /// Checkbox flag to determine availability of auto-scale
        /// </summary>
        public bool EnableAutoManualScaleSwitcher
        {
            get { return enableAutoManualScaleSwitcher; }
            set { enableAutoManualScaleSwitcher = value; }
        }

        /// <summary>
        /// Changing type of scaling changes available indication
        /// </summary>
        public ChartPriceScaleRendererScaleMovingType DefaultScaleMovingType
        {
            get { return defaultScaleMovingType; }
            set { defaultScaleMovingType = value; }
        }

        /// <summary>
        /// Symbol
        /// </summary>
        protected virtual Symbol? RelatedSymbol
        {
            // Reads the symbol from the chart model, so it must not be used once Dispose has
            // cleared Chart; derived classes can override it to supply another symbol, which
            // SymbolTickSize and MinimalSymbolTickSize then follow.
            get { return this.Chart!.Model.Symbol; }
        }


        /// <summary>
        /// Tick size of related symbol. Return <c>NaN</c> if there is no symbol. 
        /// </summary>
        private double SymbolTickSize
        {
            get
            {
                // A custom tick size on the chart model takes precedence over the symbol's own
                // tick size.
                if (Chart!.Model.UseCustomTickSize)
                    return Chart.Model.CustomTickSize;

                // Yields NaN when no symbol is available.
                return RelatedSymbol?.TickSize ?? double.NaN;
            }
        }

        /// <summary>
        /// First(minimal) tick size of related symbol. Return <c>0</c> if it is not available. 
        /// </summary>
        private double MinimalSymbolTickSize
        {
            get
            {
                // Same override as SymbolTickSize, so with a custom tick size both properties
                // return the same value.
                if (Chart!.Model.UseCustomTickSize)
                    return Chart.Model.CustomTickSize;

                // Falls back to the first entry of the symbol's variable tick list, and to 0 when
                // there is no symbol, no list or an empty list, which leaves CorrectStep's minimum
                // clamp with no effect on positive steps.
                return RelatedSymbol?.VariableTickList?.FirstOrDefault()?.TickSize ?? 0.0;
            }
        }

        private bool AllowAutoManualScaleSwitcher
        {
            get
            {
                // Turning the switcher off hides it in every window type; Draw then sets
                // AutoScaleRect to empty, and the context menu loses its scale-behavior and fit
                // items.
                if (!EnableAutoManualScaleSwitcher)
                    return false;

                // Indicator windows, and any type other than Main and Overlay, show the switcher
                // whenever it is enabled; main and overlay windows also need the chart to permit
                // it.
                return (WindowType != ChartPriceScaleRendererWindowType.Main &&
                        WindowType != ChartPriceScaleRendererWindowType.Overlay) || Chart!.AllowAutoManualScaleSwitcher;
            }
        }

        private ChartPriceScaleRendererScaleMovingType ScaleMovingType
        {
            get
            {
                // Starts from the configured default; only main and overlay windows of a chart
                // using points-and-figures aggregation are forced into Pan, so dragging their
                // scale shifts the range instead of zooming it.
                var scaleMovingType = DefaultScaleMovingType;

                if (Chart != null)
                    if (WindowType == ChartPriceScaleRendererWindowType.Main || WindowType == ChartPriceScaleRendererWindowType.Overlay)
                        if (Chart.Model?.Aggregation as HistoryAggregationPointsAndFigures != null)
                            scaleMovingType = ChartPriceScaleRendererScaleMovingType.Pan;

                return scaleMovingType;
            }
        }

        /// <summary>
        /// Will be called then window will be scrolled by price scale manually
        /// </summary>
        public event Action<double>? OnScaleMovingStart;

        /// <summary>
        /// Will be called then mouse will clock on a price scale
        /// </summary>
        public event Action? OnScaleMouseMove;

        /// <summary>
        /// Will be called then window scaling zoom will change manually 
        /// </summary>
        public event Action? OnScaleManualZooming;

        /// <summary>
        /// Cash item series settings
        /// </summary>
        private ChartCashItemSeriesSettings? AssignedCashItemSeriesSettings
        {
            get
            {
                // With no chart, for example after Dispose, the settings passed to the constructor
                // are returned.
                if (Chart == null)
                    return assignedCashItemSeriesSettings;

                // Overlay windows use the settings of their overlay's series, and every other
                // window type uses the chart's main series settings; the cast assumes an Overlay
                // window is a ChartOverlayWindow.
                return WindowType == ChartPriceScaleRendererWindowType.Overlay
                    ? ((ChartOverlayWindow)Window).Overlay.CashItemSeriesSettings
                    : Chart.cashItemSeriesSettings;
            }
        }

        /// <summary>
        /// Chart object
        /// </summary>
        public Chart? Chart
        {
            get { return chart; }
            private set { chart = value; }
        }

        /// <summary>
        /// Representing window scaling regime
        /// </summary>
        public ChartPriceScaleRendererWindowType WindowType
        {
            get { return windowType; }
        }

        #region Constructor

        /// <summary>
        /// Smart constructor with required fields and dependencies
        /// </summary>
        /// <param name="chart"></param>
        /// <param name="windowType"></param>
        /// <param name="assignedCashItemSeriesSettings"></param>
        public ChartPriceScaleRenderer(Chart chart, ChartPriceScaleRendererWindowType windowType = ChartPriceScaleRendererWindowType.Main, ChartCashItemSeriesSettings? assignedCashItemSeriesSettings = null) : base(chart.priceScaleRendererSettings)
        {
            Chart = chart;
            this.windowType = windowType;
            this.assignedCashItemSeriesSettings = assignedCashItemSeriesSettings;

            // This centered, non-wrapping format is used to draw the behavior label inside the
            // switcher strip.
            autoScaleStringFormat = new StringFormat
            {
                Alignment = StringAlignment.Center,
                LineAlignment = StringAlignment.Center,
                FormatFlags = StringFormatFlags.NoWrap
            };

            // Fills the four behavior labels so Draw has texts before any later language change.
            Localize();
        }

        #endregion Constructor

        #region Methods

        /// <summary>
        /// Renders only when visible and when given ChartRendererDrawingAdvancedParams whose symbol
        /// exists and is not Removed; errors in the label loop are logged and the clip is still
        /// reset, while any other exception is swallowed by the outer catch.
        /// </summary>
        public override void Draw(Graphics gr, ChartWindow window, ChartWindowsContainerBase windowsContainer, object advParams = null)
        {
            if (!this.Visible)
                return;

            if (advParams is not ChartRendererDrawingAdvancedParams p)
                return;

            if (p.Symbol == null || p.Symbol.State == BusinessObjectState.Removed)
                return;

            try
            {
                // bottomY is where the left-aligned axis line ends: the container height minus the
                // time scale, also minus half the scroller when it is additionally visible, or
                // minus the container's x-scale height when either renderer is missing.
                int bottomY;
                if (window.WindowsContainer?.scrollerRenderer != null && window.WindowsContainer.timeScaleRenderer != null)
                {
                    if (window.WindowsContainer.scrollerRenderer.AdditionalVisability)
                        bottomY = windowsContainer.Rectangle.Height  // whole height
                                  - (window.WindowsContainer.scrollerRenderer.Rectangle.Height / 2) // scroller visible part 
                                  - window.WindowsContainer.timeScaleRenderer.GetPreferredHeight() // time scale
                                  - 2; // fix for value 
                    else
                        bottomY = windowsContainer.Rectangle.Height // whole height
                                      - window.WindowsContainer.timeScaleRenderer.GetPreferredHeight(); // time scale
                }
                else
                {
                    bottomY = windowsContainer.Rectangle.Height - windowsContainer.GetXScaleHeight();
                }

                // The switcher strip spans the scale width at its top and is one font height plus
                // 8 pixels tall; an empty rectangle makes every later Contains test fail, which
                // disables hover, click, cursor and tooltip for it.
                AutoScaleRect = AllowAutoManualScaleSwitcher ? new Rectangle(Rectangle.X, Rectangle.Y, Rectangle.Width, PriceScaleSettings.PriceScaleFont.Height + 8) : Rectangle.Empty;

                // The background extends 2 pixels below the scale rectangle.
                gr.FillRectangle(PriceScaleSettings.scaleBackBrush, new System.Drawing.Rectangle(rectangle.Location, new Size(rectangle.Width, rectangle.Height + 2)));

                // Left alignment draws the axis on the scale's left edge down to bottomY, right
                // alignment on its right edge.
                if (Alignment == ChartPriceScaleRendererAlignment.Left)
                    gr.DrawLine(PriceScaleSettings.scaleAxisPen, Rectangle.X, Rectangle.Y, Rectangle.X, bottomY);
                else
                    gr.DrawLine(PriceScaleSettings.scaleAxisPen, Rectangle.Right, Rectangle.Y, Rectangle.Right, Rectangle.Height);

                var fMinFloatY = window.FminFloatY;
                var fMaxFloatY = window.FmaxFloatY;

                // A collapsed window shows only the behavior text kept from the last full draw,
                // with no ticks or labels.
                if (window.Collapsed)
                {
                    gr.DrawString(currentScaleBehaviorText, PriceScaleSettings.PriceScaleFont, PriceScaleSettings.scaleTextBrush, AutoScaleRect, Utils.StringFormatCenterCenter);
                    return;
                }

                // Sentinel extremes, a zero-height range or infinite bounds leave only the
                // background and axis line drawn.
                if (fMinFloatY == double.MaxValue || fMaxFloatY == double.MinValue || fMinFloatY == fMaxFloatY || double.IsInfinity(fMinFloatY) || double.IsInfinity(fMaxFloatY))
                    return;

                // clip view 
                var clip = window.ClientRectangle;

                // The clip covers the window's client area plus the scale width so grid lines can
                // run from the plot into the scale; with right alignment it starts at x = 0
                // instead of the client area's left edge.
                if (Alignment == ChartPriceScaleRendererAlignment.Left)
                    gr.SetClip(new System.Drawing.Rectangle(clip.X, clip.Y, clip.Width + Rectangle.Width, clip.Height));
                else
                    gr.SetClip(new System.Drawing.Rectangle(0, clip.Y, clip.Width + Rectangle.Width, clip.Height));

                try
                {
                    var symbol = p.Symbol;

                    // The label band height is the font size truncated to an integer, plus 18
                    // pixels; for a 9-point font each label gets a 27-pixel band, which is passed
                    // to CalcStep together with the value range and pixel span.
                    var itemHeight = (int)PriceScaleSettings.PriceScaleFont.Size + 18;

                    // MaxC is the scale's bottom pixel and MinC its top, so they equal
                    // Rectangle.Bottom and Rectangle.Y after each full draw.
                    MaxC = Rectangle.Y + Rectangle.Height;
                    MinC = Rectangle.Y;

                    var step = CalcStep(fMaxFloatY, fMinFloatY, MaxC, MinC, itemHeight, new decimal?((decimal)SymbolTickSize));

                    var minimalSymbolTickSize = MinimalSymbolTickSize;
                    var seriesDataType = ChartCashItemSeriesDataType.Absolute;

                    // Main and overlay scales follow the data type of the main price series
                    // (absolute, relative or log) and fall back to absolute; indicator scales are
                    // always treated as absolute.
                    switch (WindowType)
                    {

                        case ChartPriceScaleRendererWindowType.Main:
                        case ChartPriceScaleRendererWindowType.Overlay:
                            seriesDataType = ((ChartCashItemSeries?)p.MainPriceRenderer?.Series)?.settings.DataType ?? ChartCashItemSeriesDataType.Absolute;
                            break;
                        case ChartPriceScaleRendererWindowType.Indicator:
                            seriesDataType = ChartCashItemSeriesDataType.Absolute;
                            break;
                    }

                    step = CorrectStep(step, symbol, minimalSymbolTickSize, seriesDataType);

                    var start = CalcStart(step, fMinFloatY);

                    var numOfIterations = 0;
                    // The loop runs from the first grid value to three steps above the visible
                    // maximum; the counter below stops it after 1001 passes, so a tiny or zero
                    // step cannot hang drawing.
                    for (var value = start; value <= fMaxFloatY + 3 * step; value += step)
                    {
                        // The double-to-decimal conversion keeps at most 15 significant digits, so
                        // drift from repeated addition is trimmed before use, e.g.
                        // 1.2000000000000002 becomes 1.2.
                        value = (double)(decimal)value;
                        numOfIterations++;
                        // Since MaxC equals Rectangle.Bottom, corY ends up as the rounded screen y
                        // of the value: a value mapped to y 120.6 on a scale with bottom 400 gives
                        // y = 121 - 400 = -279 and corY = 121.
                        var y = Math.Round(window.PointsConverter.GetScreenY((double)value)) - Rectangle.Bottom;
                        var corY = MaxC + y;

                        // Ticks and labels are drawn only strictly between the top and bottom of
                        // the scale; a value landing exactly on an edge is skipped.
                        if (corY > Rectangle.Y)
                        {
                            if (corY < Rectangle.Y + Rectangle.Height)
                            {
                                if (Alignment == ChartPriceScaleRendererAlignment.Left)
                                {
                                    // Left-aligned scales also draw a grid line across the plot
                                    // when grid visibility is on and the line is below the
                                    // window's top padding; right-aligned scales draw only a
                                    // 3-pixel tick at their right edge.
                                    if (PriceScaleSettings.ScaleGridVisibility && window.PaddingTop < corY)
                                        gr.DrawLine(PriceScaleSettings.scaleGridPen, clip.X + 1, (int)corY, Rectangle.X, (int)corY);

                                    gr.DrawLine(PriceScaleSettings.scaleAxisPen, Rectangle.X, (int)corY, Rectangle.X + 3, (int)corY);
                                }
                                else
                                {
                                    gr.DrawLine(PriceScaleSettings.scaleAxisPen, Rectangle.Right - 1, (int)corY, Rectangle.Right - 4, (int)corY);
                                }
                            }
                        }

                        if (corY > Rectangle.Y)
                        {
                            if (corY < Rectangle.Y + Rectangle.Height)
                            {
                                // The label rectangle is centered vertically on corY, inset 2
                                // pixels from the left, and aligned by the scale's configured text
                                // alignment.
                                var text = FormatPrice(value, p, seriesDataType, this);
                                var textRect = new Rectangle(Rectangle.X + 2, (int)(corY - itemHeight / 2 + 1.0), Rectangle.Width - 5, itemHeight);
                                var stringFormat = Utils.GetStringFormatFromDataGridViewContentAlignment(PriceScaleSettings.ScaleTextAlignment);
                                gr.DrawString(text, PriceScaleSettings.PriceScaleFont, PriceScaleSettings.scaleTextBrush, textRect, stringFormat);
                            }
                        }

                        if (numOfIterations > 1000)
                            break;
                    }
                }
                catch (Exception exc)
                {
                    Core.Instance.Loggers.Log(exc);
                }

                // The clip is reset so the switcher strip can be drawn under its own clip, the
                // scale rectangle.
                gr.ResetClip();

                if (AllowAutoManualScaleSwitcher)
                {
                    gr.SetClip(Rectangle);
                    // The hover highlight uses mousePosition, which ProcessMouseMove updates to
                    // the cursor location on moves while no drag is running.
                    gr.FillRectangle(AutoScaleRect.Contains(mousePosition) ? hoverBackBrush : PriceScaleSettings.scaleBackBrush, AutoScaleRect);
                    gr.DrawRectangle(PriceScaleSettings.scaleAxisPen, AutoScaleRect);

                    // A behavior outside the four known ones shows "ZOOM", which GetToolTip checks
                    // for; the text is also kept for collapsed draws.
                    currentScaleBehaviorText = window.ScaleBehavior switch
                    {
                        ChartWindowScaleBehavior.Auto => autoText,
                        ChartWindowScaleBehavior.AutoCentered => centerText,
                        ChartWindowScaleBehavior.KeepInView => keepInViewText,
                        ChartWindowScaleBehavior.Manual => manualText,
                        _ => "ZOOM"
                    };

                    gr.DrawString(currentScaleBehaviorText.ToUpper(), PriceScaleSettings.PriceScaleFont, AutoScaleRect.Contains(mousePosition) ? hoverTextBrush : PriceScaleSettings.scaleTextBrush, AutoScaleRect, autoScaleStringFormat);

                    gr.ResetClip();
                }

                // Dims the scale that is not active, the main scale while an overlay has focus or
                // an overlay scale while none does, with a layer of the background color at alpha
                // 100.
                if (Chart != null)
                    if ((WindowType == ChartPriceScaleRendererWindowType.Main && Chart.FocusedOverlay != null) ||
                        (WindowType == ChartPriceScaleRendererWindowType.Overlay && Chart.FocusedOverlay == null))
                        gr.FillRectangle(new SolidBrush(Color.FromArgb(100, PriceScaleSettings.scaleBackBrush.Color)), Rectangle);
            }
            catch { }
        }

        /// <summary>
        /// Returns null for clicks outside a visible, expanded scale; otherwise it builds a menu
        /// whose items all run through the chart's command processor, and the menu can come back
        /// empty when neither section applies.
        /// </summary>
        public override NativeContextMenu? GetContextMenu(TradingPlatform.BusinessLayer.Native.NativeMouseEventArgs e, ChartBase? chartBase)
        {
            if (!Visible || Window.Collapsed || !Rectangle.Contains(e.Location))
                return null;

            var menu = new NativeContextMenu();

            if (AllowAutoManualScaleSwitcher)
            {
                // Auto and Manual are offered whenever the switcher is allowed; AutoCentered and
                // KeepInView appear only on the main window's scale.
                menu.Items.Add(new SetScaleBehaviorChartCommand(Window, ChartWindowScaleBehavior.Auto).ToNativeMenuItem(Chart!.CommandProcessor, NativeMenuClickType.Close));

                if (WindowType == ChartPriceScaleRendererWindowType.Main)
                {
                    menu.Items.Add(new SetScaleBehaviorChartCommand(Window, ChartWindowScaleBehavior.AutoCentered).ToNativeMenuItem(Chart.CommandProcessor, NativeMenuClickType.Close));
                    menu.Items.Add(new SetScaleBehaviorChartCommand(Window, ChartWindowScaleBehavior.KeepInView).ToNativeMenuItem(Chart.CommandProcessor, NativeMenuClickType.Close));
                }

                menu.Items.Add(new SetScaleBehaviorChartCommand(Window, ChartWindowScaleBehavior.Manual).ToNativeMenuItem(Chart.CommandProcessor, NativeMenuClickType.Close));
                menu.Items.Add(new NativeMenuSeparator());

                menu.Items.Add(new ResetAspectRatioChartCommand(Chart, Window).ToNativeMenuItem(Chart.CommandProcessor, NativeMenuClickType.Close));

                // The lock item toggles: it carries the opposite of the current LockAspectRatio.
                if (Chart.AllowLockAspecRatio)
                    menu.Items.Add(new LockAspectRatioChartCommand(Chart, Window, !Chart.LockAspectRatio).ToNativeMenuItem(Chart.CommandProcessor, NativeMenuClickType.Close));

                var command1 = new FitIndicatorsChartCommand(this);
                var command2 = new FitOrdersChartCommand(this);
                var command3 = new FitDrawingsChartCommand(Window);
                // A separator precedes the fit items only when the indicator, order or drawing fit
                // command is visible; the drawing and VWAP fit items are added regardless.
                if (command1.Visible || command2.Visible || command3.Visible)
                    menu.Items.Add(new NativeMenuSeparator());

                if (command1.Visible) menu.Items.Add(command1.ToNativeMenuItem(Chart.CommandProcessor, NativeMenuClickType.Classic));
                if (command2.Visible) menu.Items.Add(command2.ToNativeMenuItem(Chart.CommandProcessor, NativeMenuClickType.Classic));
                menu.Items.Add(command3.ToNativeMenuItem(Chart.CommandProcessor, NativeMenuClickType.Classic));
                menu.Items.Add(new FitVwapChartCommand(Chart).ToNativeMenuItem(Chart.CommandProcessor, NativeMenuClickType.Classic));
            }

            // Scale-type choices (absolute, relative, log) need series settings and apply only to
            // main and overlay windows.
            if (AssignedCashItemSeriesSettings != null)
                if (WindowType == ChartPriceScaleRendererWindowType.Main || WindowType == ChartPriceScaleRendererWindowType.Overlay)
                {
                    menu.Items.Add(new NativeMenuSeparator());

                    menu.Items.Add(new SetScaleTypeChartCommand(Chart, Window, AssignedCashItemSeriesSettings, ChartCashItemSeriesDataType.Absolute).ToNativeMenuItem(Chart.CommandProcessor, NativeMenuClickType.Close));
                    menu.Items.Add(new SetScaleTypeChartCommand(Chart, Window, AssignedCashItemSeriesSettings, ChartCashItemSeriesDataType.Relative).ToNativeMenuItem(Chart.CommandProcessor, NativeMenuClickType.Close));
                    menu.Items.Add(new SetScaleTypeChartCommand(Chart, Window, AssignedCashItemSeriesSettings, ChartCashItemSeriesDataType.Log).ToNativeMenuItem(Chart.CommandProcessor, NativeMenuClickType.Close));

                    // The overlay picker appears only on a left-aligned scale, with a chart base
                    // given and more than one overlay, one item per overlay.
                    if (Alignment == ChartPriceScaleRendererAlignment.Left && chartBase != null && Chart.Overlays.Count > 1)
                    {
                        menu.Items.Add(new NativeMenuSeparator());

                        foreach (var o in Chart.Overlays)
                            menu.Items.Add(new SetActiveOverlayChartCommand(Chart, o).ToNativeMenuItem(Chart.CommandProcessor, NativeMenuClickType.Close));
                    }
                }

            return menu;
        }

        /// <summary>
        /// Reloads the four behavior labels shown in the switcher strip after the base class has
        /// localized its own texts; Draw and GetToolTip read them later.
        /// </summary>
        public override void Localize()
        {
            base.Localize();

            autoText = loc._(ChartWindowScaleBehavior.Auto.GetDescription(), null, "Auto");
            centerText = loc._("Center", null, "Auto");
            keepInViewText = loc._("Keep in view", null, "Auto");
            manualText = loc._(ChartWindowScaleBehavior.Manual.GetDescription(), null, "Auto");
        }

        /// <summary>
        /// The hover brushes are rebuilt from the selected theme's primary back and text colors;
        /// Draw uses them while the cursor is over the switcher strip.
        /// </summary>
        public override void ThemeChanged(bool applyToTable)
        {
            base.ThemeChanged(applyToTable);

            hoverBackBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.PrimaryBackColor);
            hoverTextBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.PrimaryTextColor);
        }

        /// <summary>
        /// Marks the renderer dead through IsAlive and clears Window and Chart before base
        /// disposal; afterwards AssignedCashItemSeriesSettings falls back to the constructor value
        /// and Draw skips its dimming step.
        /// </summary>
        public override void Dispose()
        {
            IsAlive = false;

            Window = null;
            Chart = null;

            base.Dispose();
        }

        #region Mouse events

        /// <summary>
        /// A press of any button inside the scale first sets the chart's focused overlay: none for
        /// the main scale, or the window's own overlay for a visible overlay scale.
        /// </summary>
        public override bool ProcessMouseDown(TradingPlatform.BusinessLayer.Chart.ChartMouseNativeEventArgs e)
        {
            if (Chart != null)
            {
                if (WindowType == ChartPriceScaleRendererWindowType.Main)
                {
                    if (Rectangle.Contains(e.Location))
                        Chart.FocusedOverlay = null;
                } else if (Visible && WindowType == ChartPriceScaleRendererWindowType.Overlay)
                {
                    if (Rectangle.Contains(e.Location))
                        Chart.FocusedOverlay = ((ChartOverlayWindow)Window).Overlay;
                }
            }

            // Only a left press on a visible, expanded window goes on; the anchor position is
            // reset and any earlier drag is cleared.
            if (!Visible || e.Button != TradingPlatform.BusinessLayer.Native.NativeMouseButtons.Left || Window.Collapsed)
                return false;

            mousePosition = e.Location;
            dragState = 너.ScaleDragState.None;

            // A press on the switcher strip toggles between Auto and Manual and starts no drag; on
            // an overlay scale the new behavior is applied to every overlay's window, so all
            // overlays switch together.
            if (AutoScaleRect.Contains(e.Location) && e.Window != null && !((ChartWindow)e.Window).Collapsed)
            {
                var scaleBehavior = ToggleScaleBehavior(Window.ScaleBehavior);

                if (WindowType == ChartPriceScaleRendererWindowType.Overlay && Chart != null)
                {
                    foreach (var overlay in Chart.Overlays)
                        Chart.CommandProcessor.ExecuteCommand(new SetScaleBehaviorChartCommand(overlay.Window, scaleBehavior));
                }
                else
                    Chart?.CommandProcessor.ExecuteCommand(new SetScaleBehaviorChartCommand(Window, scaleBehavior));

                return true;
            }

            // Anywhere else on the scale a drag begins: the current visible min and max are saved
            // as the baseline that ProcessMouseMove offsets, and mouse capture is requested so
            // moves keep arriving.
            if (Rectangle.Contains(e.Location))
            {
                screenChangedFMinFloatY = Window.FminFloatY;
                screenChangedFMaxFloatY = Window.FmaxFloatY;
                dragState = 너.ScaleDragState.Dragging;

                e.NeedMouseCapture = true;

                if (Chart != null)
                {
                    if (WindowType == ChartPriceScaleRendererWindowType.Overlay)
                        Chart.FocusedOverlay = ((ChartOverlayWindow)Window).Overlay;
                    else if (WindowType == ChartPriceScaleRendererWindowType.Main)
                        Chart.FocusedOverlay = null;


                    // In Custom moving type the drag is left to listeners, notified here of the
                    // press.
                    if (ScaleMovingType == ChartPriceScaleRendererScaleMovingType.Custom)
                        OnScaleMouseMove?.Invoke();
                }

                return true;
            }

            return false;
        }

        public override bool ProcessMouseMove(TradingPlatform.BusinessLayer.Chart.ChartMouseNativeEventArgs e)
        {
            if (!Visible)
                return false;

            // initMouse is set after any move that is not a drag inside the scale and on re-entry
            // during a drag; the next move rebases the anchor and the saved min and max, so a drag
            // resumed inside the scale starts from the current range without a jump.
            if (initMouse)
            {
                mousePosition = e.Location;
                screenChangedFMinFloatY = Window.FminFloatY;
                screenChangedFMaxFloatY = Window.FmaxFloatY;

                initMouse = false;
            }

            if (dragState == 너.ScaleDragState.Dragging)
            {
                // Only moves strictly inside the scale rectangle change the scale.
                if (e.Location.X > Rectangle.Left && e.Location.X < Rectangle.Right && e.Location.Y > Rectangle.Top && e.Location.Y < Rectangle.Bottom)
                {
                    // This is the fraction of the scale height moved since the anchor, positive
                    // when dragging down: 20 pixels on a 400-pixel scale gives 0.05, while moves
                    // of 4 pixels or less on that scale stay at or under the 1% threshold and are
                    // ignored.
                    changingValue = (double)(e.Location.Y - mousePosition.Y) / Rectangle.Height;

                    if (Math.Abs(changingValue) > 0.01)
                    {
                        if (ScaleMovingType == ChartPriceScaleRendererScaleMovingType.Zoom)
                        {
                            // With a locked aspect ratio outside Auto, each move past the
                            // threshold issues one zoom-in (upward) or zoom-out (downward) command
                            // and resets the anchor, so zoom proceeds in steps.
                            if (Chart.LockAspectRatio && Window.ScaleBehavior != ChartWindowScaleBehavior.Auto)
                            {
                                if (changingValue < 0)
                                    Chart.CommandProcessor.ExecuteCommand(new ZoomInChartCommand(Chart, false, false));
                                else
                                    Chart.CommandProcessor.ExecuteCommand(new ZoomOutChartCommand(Chart, false, false));

                                mousePosition = e.Location;
                            } else
                            {
                                // Otherwise the saved range is widened or narrowed on both sides:
                                // on a first move with saved max 100, min 90 and changingValue
                                // 0.05, delta is 0.05 * 10 / 2 = 0.25, giving max 100.25 and min
                                // 89.75; dragging up makes delta negative and narrows the range.
                                delta = changingValue * (Window.FmaxFloatY - Window.FminFloatY) / 2;

                                // A zoom switches the window to Manual unless it is in KeepInView,
                                // which keeps its behavior.
                                if (Window.ScaleBehavior != ChartWindowScaleBehavior.KeepInView)
                                    Window.ScaleBehavior = ChartWindowScaleBehavior.Manual;

                                Window.SetMinMaxScale(screenChangedFMaxFloatY + delta, screenChangedFMinFloatY - delta, AssignedCashItemSeriesSettings.DataType == ChartCashItemSeriesDataType.Log ? AssignedCashItemSeriesSettings.logDataConverter : null);
                                OnScaleManualZooming?.Invoke();
                            }
                        }
                        else if (ScaleMovingType == ChartPriceScaleRendererScaleMovingType.Pan)
                        {
                            // Pan shifts both saved bounds by the full fraction of the current
                            // range: 0.05 of a range of 10 moves both up by 0.5 when dragging
                            // down.
                            delta = changingValue * (Window.FmaxFloatY - Window.FminFloatY);
                            Window.SetMinMaxScale(screenChangedFMaxFloatY + delta, screenChangedFMinFloatY + delta, AssignedCashItemSeriesSettings.DataType == ChartCashItemSeriesDataType.Log ? AssignedCashItemSeriesSettings.logDataConverter : null);
                        }
                        else
                        {
                            // Custom mode leaves scaling to subscribers and passes the pixel
                            // offset from the anchor; the anchor is not reset here, so the offset
                            // grows over the whole drag.
                            OnScaleMovingStart?.Invoke(e.Location.Y - mousePosition.Y);
                        }

                        // A redraw is requested only once the threshold is crossed.
                        e.NeedRedraw = true;
                    }

                    return base.ProcessMouseMove(e);
                }
            }

            initMouse = true;

            return base.ProcessMouseMove(e);
        }

        /// <summary>
        /// Ends any drag wherever the button is released and always reports the event as unhandled.
        /// </summary>
        public override bool ProcessMouseUp(TradingPlatform.BusinessLayer.Chart.ChartMouseNativeEventArgs e)
        {
            base.ProcessMouseUp(e);

            initMouse = false;
            dragState = 너.ScaleDragState.None;

            return false;
        }

        /// <summary>
        /// Entering the scale during a drag arms initMouse so that the next move rebases the
        /// anchor.
        /// </summary>
        public override void ProcessMouseEnter(TradingPlatform.BusinessLayer.Native.NativeMouseEventArgs e)
        {
            base.ProcessMouseEnter(e);

            if (dragState == 너.ScaleDragState.Dragging)
                initMouse = true;
        }

        /// <summary>
        /// A double-click inside an expanded scale calls AutoFit(true) on the window and consumes
        /// the event.
        /// </summary>
        public override bool ProcessMouseDoubleClick(TradingPlatform.BusinessLayer.Chart.ChartMouseNativeEventArgs e)
        {
            if (!Window.Collapsed && Rectangle.Contains(e.Location))
            {
                Window.AutoFit(true);
                return true;
            }

            return false;
        }

        /// <summary>
        /// Auto turns into Manual; every other behavior, including AutoCentered and KeepInView,
        /// turns into Auto.
        /// </summary>
        private static ChartWindowScaleBehavior ToggleScaleBehavior(ChartWindowScaleBehavior value)
            => value switch
            {
                ChartWindowScaleBehavior.Auto => ChartWindowScaleBehavior.Manual,
                _ => ChartWindowScaleBehavior.Auto
            };

        #endregion Mouse events

        #endregion

        /// <summary>
        /// Indicator scales always use the symbol's price format, or give an empty string without a
        /// symbol, whatever the series data type.
        /// </summary>
        private static string FormatPrice(double value, ChartRendererDrawingAdvancedParams p, ChartCashItemSeriesDataType seriesDataType, ChartPriceScaleRenderer priceScale)
        {
            var symbol = p.Symbol;
            var formattedValue = string.Empty;

            if (priceScale.WindowType == ChartPriceScaleRendererWindowType.Indicator)
            {
                if (symbol != null)
                    formattedValue = symbol.FormatPrice(value, p.EvnorixChart.Model);
            }
            else if (seriesDataType == ChartCashItemSeriesDataType.Relative)
            {
                // Relative values are percentages with two decimals in the current culture, e.g.
                // 3.456 becomes "3.46%".
                formattedValue = $"{value:f2}%";
            }
            else if (seriesDataType == ChartCashItemSeriesDataType.Log)
            {
                // Log-scale grid values are converted back through the main series' log converter
                // so that labels show real prices.
                var realValue = ((ChartCashItemSeries)p.MainPriceRenderer.Series).settings.logDataConverter.Revert(value);

                if (symbol != null)
                    formattedValue = symbol.FormatPrice(realValue, p.EvnorixChart.Model);
            }
            else
            {
                // Without a symbol the raw value is printed in invariant culture.
                if (symbol != null)
                    formattedValue = symbol.FormatPrice(value, p.EvnorixChart.Model);
                else
                    formattedValue = value.ToString(System.Globalization.CultureInfo.InvariantCulture);
            }

            return formattedValue;
        }

        /// <summary>
        /// Public entry to the inherited step calculation, with a default label band of 38 pixels.
        /// </summary>
        public double CalcScaleStep(double maxV, double minV, double maxC, double minC, int itemHeight = 38, decimal? minChange = null)
        {
            return CalcStep(maxV, minV, maxC, minC, itemHeight, minChange);
        }

        public double CorrectStep(double step, Symbol? instrument, double activeInstrumentPipSize, ChartCashItemSeriesDataType seriesDataType)
        {
            // For absolute data with a symbol, the step is raised to at least the minimal tick
            // size, e.g. 0.003 becomes 0.01 for a 0.01 tick; this reads MinimalSymbolTickSize
            // again rather than the parameter.
            if (instrument != null && (seriesDataType == ChartCashItemSeriesDataType.Absolute))
            {
                var minimalSymbolTickSize = MinimalSymbolTickSize;
                if (step < minimalSymbolTickSize)
                    step = minimalSymbolTickSize;
            }

            // With custom markings, customStep is the marking value times the pip size passed in,
            // and the computed step is kept only if it is at least twice customStep: markings of 5
            // and a pip size of 0.01 give customStep 0.05, so a step of 0.08 becomes 0.05 while
            // 0.2 stays; a pip size of 0 makes the ratio infinite for positive steps, so they are
            // kept.
            if (PriceScaleSettings.UseCustomYMarkings)
            {
                var customStep = PriceScaleSettings.CustomYMarkingValue * activeInstrumentPipSize;

                if (!(step / customStep >= 2))
                    step = customStep;
            }

            return step;
        }

        /// <summary>
        /// Estimates the pixel width the scale needs by measuring the formatted visible extremes in
        /// the scale font; the Graphics is used only for measuring.
        /// </summary>
        public int GetPreferredWidth(ChartCashItemSeriesSettings? settings, Graphics gr, Symbol? instrument)
        {
            var prefWidth = 0;
            var seriesDataType = ChartCashItemSeriesDataType.Absolute;

            switch (WindowType)
            {
                case ChartPriceScaleRendererWindowType.Main:
                case ChartPriceScaleRendererWindowType.Overlay:
                    seriesDataType = settings != null ? settings.DataType : ChartCashItemSeriesDataType.Absolute;
                    break;
                case ChartPriceScaleRendererWindowType.Indicator:
                    seriesDataType = ChartCashItemSeriesDataType.Absolute;
                    break;
            }

            // Only the visible minimum and maximum are measured, each with a "-" prefix to leave
            // room for a sign.
            var values = new[] { Window.FminFloatY, Window.FmaxFloatY };

            foreach (var value in values)
            {
                var strValue = string.Empty;

                if (seriesDataType == ChartCashItemSeriesDataType.Relative)
                {
                    strValue = $"{value:f2}%";
                }
                else if (seriesDataType == ChartCashItemSeriesDataType.Log)
                {
                    // Log data is reverted through the settings' converter, so settings must not
                    // be null when a Main or Overlay window uses log data.
                    var realValue = settings.logDataConverter.Revert(value);

                    if (instrument != null)
                        strValue = instrument.FormatPrice(realValue, Chart!.Model);
                }
                else
                {
                    if (instrument != null)
                        strValue = instrument.FormatPrice(value, Chart!.Model);
                }

                var lSize = (int)gr.MeasureString("-" + strValue, PriceScaleSettings.PriceScaleFont).Width;

                if (prefWidth < lSize)
                    prefWidth = lSize;
            }

            // The width floor is the measured width of the text "RELATIv" in the scale font, and 5
            // pixels of padding are added after it.
            var safetyWidth = (int)gr.MeasureString("RELATIv", PriceScaleSettings.PriceScaleFont).Width;

            if (prefWidth < safetyWidth)
                prefWidth = safetyWidth;

            prefWidth += 5;

            // In relative mode with a begin-of-screen basis, the width never shrinks while the
            // instrument stays the same: a measured 40 with a cached 52 returns 52, but a new
            // instrument name resets the cache to 0, so 40 is returned and cached.
            if (seriesDataType == ChartCashItemSeriesDataType.Relative && settings != null && settings.BasisType == ChartCashItemSeriesDataTypeBasisType.BeginOfScreen)
            {
                if (instrument != null && lastInstrumentName != instrument.Name)
                    cachedWidth = 0;

                prefWidth = Math.Max(cachedWidth, prefWidth);

                cachedWidth = prefWidth;
                // The last name is kept while no instrument is assigned.
                lastInstrumentName = instrument?.Name ?? lastInstrumentName;
            }

            return prefWidth;
        }

        /// <summary>
        /// Collapsed windows defer to the base cursor; during a drag inside the scale the vertical
        /// resize cursor is shown, a hand over the switcher strip, otherwise none.
        /// </summary>
        internal override NativeCursors GetCursor(TradingPlatform.BusinessLayer.Chart.ChartMouseNativeEventArgs a)
        {
            if (Window.Collapsed)
                return base.GetCursor(a);

            if (dragState == 너.ScaleDragState.Dragging)
            {
                if (a.Location.X > Rectangle.Left && a.Location.X < Rectangle.Right && a.Location.Y > Rectangle.Top && a.Location.Y < Rectangle.Bottom)
                {
                    return NativeCursors.SizeNS;
                }
            }

            if (AutoScaleRect.Contains(a.Location))
                return NativeCursors.Hand;

            return NativeCursors.None;
        }

        /// <summary>
        /// Shown only over the switcher strip of an expanded window with a chart: the "Zoom" text
        /// when the strip shows the fallback "ZOOM" label, and the "Auto" text for any of the four
        /// known behaviors.
        /// </summary>
        internal override string? GetToolTip(TradingPlatform.BusinessLayer.Chart.ChartMouseNativeEventArgs a)
        {
            if (Window.Collapsed || Chart == null)
                return null;

            if (AutoScaleRect.Contains(a.Location))
                return loc._(currentScaleBehaviorText == "ZOOM" ? "Zoom" : "Auto", null, "Auto");

            return null;
        }

        /// <summary>
        /// Part of ILifeless; true from construction until Dispose, the only place that sets it
        /// false.
        /// </summary>
        public bool IsAlive
        {
            get { return isAlive; }
            private set { isAlive = value; }
        }
        private bool isAlive = true;
    }
}
