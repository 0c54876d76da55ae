/*
 * Draws a volatility smile as up to ten XY line series on a diagram window, with a right-docked
 * value scale, zoom and scroller renderers, and a hover panel. UpdateSeries is the entry point for
 * data: it lets SetSeries compute the total and visible X range, rebuilds the multiline Y scaler,
 * and hands each series to one of the pre-built line renderers, hiding the rest. The
 * IsDataBlockWork flag set there gates HasCorrectData, the hover panel and the
 * OnCalculateOptionInfoWindow callback. Mouse moves, leaves and data updates call
 * OnVolatilityLoad, which reports the X value under the cursor to subscribers, while DrawBitmap
 * lays out the X scale and draws the hover panel over the chart.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.ForwardCurve;
using TradingPlatform.PresentationLayer.Plugins.Renderers.OptionsAnalyserChart;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using static TradingPlatform.PresentationLayer.Plugins.Resources;
using Line = TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.ForwardCurve.ForwardCurveEvnorixStyledLineRenderer;
using SeriesData = TradingPlatform.PresentationLayer.Renderers.Chart.EvnorixChartXYSeries;

namespace TradingPlatform.PresentationLayer.Plugins.Renderers.VolatilitySmileChart
{
    public class VolatilitySmileChart : XYAxlesChart
    {
        /// <summary>
        /// The cast relies on ChartWindowFactory creating an EvnorixChartDiagramWindow; the diagram
        /// window's float X range is what SetSeries, CheckAndSeti1 and ResetScales read and write.
        /// </summary>
        public EvnorixChartDiagramWindow DiagramWindow { get => (EvnorixChartDiagramWindow)MainWindow; }
        /// <summary>
        /// True only after UpdateSeries has assigned at least one series, and reset to false at the
        /// start of every UpdateSeries call, including one with null input.
        /// </summary>
        private bool IsDataBlockWork = false;

        public bool needResetScales;

        public override int YPrecision
        {
            get => base.YPrecision; set
            {
                int val = value;
                base.YPrecision = val;
            }
        }

        /// <summary>
        /// Write-only: the format built from the precision is pushed to the crosshair overlay and
        /// to the scale settings, each only when that object already exists.
        /// </summary>
        public int YOverlayPrecision
        {
            set
            {
                string format = FormatStringGenerator.GetFormatWithPrecision(value, "#");
                if (crosshair != null) { 
                    crosshair.yOverlayPrecisionStringFormat = format;
                }
                if (scaleSettings != null)
                {
                    scaleSettings.StringFormatOverlayY = format;
                }
            }
        }
        /// <summary>
        /// A fixed pool of renderers reused for every update; index i pairs series[i] with theme
        /// color i, so series beyond the pool's size are never drawn.
        /// </summary>
        List<Line> lines = new List<Line>();
        private string cacheText;
        /// <summary>
        /// Subscribers receive a CalculateOptionInfoWindow whose Price is the data X value under
        /// the mouse cursor.
        /// </summary>
        public event Action<CalculateOptionInfoWindow> OnCalculateOptionInfoWindow;
        /// <summary>
        /// The Y scaler is built over all initial series so one scale covers every line; the
        /// autoscale renderer is replaced by visible zoom and scroller renderers, and the axis
        /// titles are removed and disposed.
        /// </summary>
        public VolatilitySmileChart(INativeWindow window, List<ChartBaseSeries> series) : base(window, null)
        {
            MainWindow.IsMainWindow = true;
            yscale.ChartScaler = new ChartMultilineScaler(series);
            yscale.Window = MainWindow;
            yscale.Docking = DockStyle.Right;

            scaleSettings.StringFormatY = "#0.##";

            crosshair.YPlateDock = DockStyle.Right;
            windowsContainer.Renderers.Remove(autoscaleRenderer);

            var zoom = windowsContainer.zoomRenderer;
            zoom.Visible = true;
            windowsContainer.Renderers.Add(zoom);

            var scroller = windowsContainer.scrollerRenderer;
            scroller.Visible = true;
            windowsContainer.Renderers.Add(scroller);

            windowsContainer.Renderers.Remove(leftTitle);
            windowsContainer.Renderers.Remove(bottomTitle);
            leftTitle.Dispose(); bottomTitle.Dispose();

            needResetScales = true;

            // Ten lines are created and added to the main window up front, matching the ten theme
            // colors in OnThemeChanged.
            for (int i = 0; i < 10; ++i)
            {
                Line line = new Line(new SeriesData());
                line.DrawCircles = true;
                line.ReadOnly = true;
                lines.Add(line);
                MainWindow.Renderers.Add(line);
            }
        }

        /// <summary>
        /// Supplies the diagram window type that DiagramWindow casts MainWindow to.
        /// </summary>
        protected override ChartWindow ChartWindowFactory(ChartPriceScaleRenderer priceScaleRenderer, ChartToolRenderer toolsRenderer)
        {
            return new EvnorixChartDiagramWindow(priceScaleRenderer, toolsRenderer);
        }

        protected override ChartScrollerRenderer ChartScrollerRendererFactory(IScrollableChart chart, IModifierKeys modifiersKey)
        {
            return new EvnorixDiagramScrollerRenderer(chart, modifiersKey, timeScaleRendererSettings);
        }

        /// <summary>
        /// Every series gets a converter bound to the same diagram window, so all lines share one X
        /// and Y mapping.
        /// </summary>
        protected override IPointsConverter PointsCoverterFactory(ISeries series)
        {
            return new PointsCoverterXY(DiagramWindow);
        }

        protected override ChartNumberHorizontalScaleRenderer TimeRendererFactory(ChartNumberScaleRendererSettings settings)
        {
            return new ChartNumberHorizontalScaleRenderer(settings)
            {
                Window = MainWindow,
            };
        }

        protected override void InitWindows()
        {
            base.InitWindows();
        }


        public void UpdateSeries(List<ChartBaseSeries> series)
        {
            IsDataBlockWork = false;
            if (series == null)
            {
                return;
            }

            // The X range is set before the lines receive their series, so the visible range is
            // already clamped when they are next drawn.
            SetSeries(DiagramWindow, series);

            yscale.ChartScaler = new ChartMultilineScaler(series);

            for (int i = 0; i < lines.Count; ++i)
            {
                if (i < series.Count)
                {
                    lines[i].Series = series[i];
                    lines[i].Visible = true;
                    IsDataBlockWork = true;
                }
                else
                {
                    // Hidden lines get a fresh empty series so they keep no reference to earlier
                    // data.
                    lines[i].Series = new EvnorixChartXYSeries();
                    lines[i].Visible = false;
                }
            }

            // Refreshes the callback for the current cursor position against the new data; the
            // dirty background forces a redraw.
            OnVolatilityLoad();


            bg.IsDirty = true;
        }


        /// <summary>
        /// Column 0 is treated as X, and only each series' first and last points are read, so the
        /// code assumes every series is sorted by ascending X. Example: series spanning 10..50 and
        /// 20..60 give a total range of 10..60.
        /// </summary>
        private void SetSeries(EvnorixChartDiagramWindow window, List<ChartBaseSeries> series)
        {
            double? minX = null;
            double? maxX = null;
            foreach (var s in series)
            {
                if (s.Count == 0)
                {
                    continue;
                }
                double first = s.GetValue(0, 0);
                if (minX == null ||
                    minX > first)
                {
                    minX = first;
                }
                double last = s.GetValue(s.Count - 1, 0);
                if (maxX == null ||
                    maxX < last)
                {
                    maxX = last;
                }
            }
            // If every series is empty the total range collapses to 0..0.
            window.FminXTotal = minX.GetValueOrDefault();
            window.FmaxXTotal = maxX.GetValueOrDefault();

            // A collapsed visible range, for example before any data or zoom, or one lying wholly
            // outside the data range, is widened to the whole data range.
            if (window.FminFloatX == window.FmaxFloatX ||
                window.FmaxFloatX <= window.FminXTotal || window.FminFloatX >= window.FmaxXTotal)
            {
                window.FminFloatX = window.FminXTotal;
                window.FmaxFloatX = window.FmaxXTotal;
            }

            // Clamps the visible range into the total; for example visible 5..40 with total 10..60
            // becomes 10..40.
            window.FminFloatX = Math.Max(window.FminFloatX, window.FminXTotal);
            window.FmaxFloatX = Math.Min(window.FmaxFloatX, window.FmaxXTotal);
        }

        /// <summary>
        /// Converts the gap between the requested right edge and the current one into pixels.
        /// Example: FmaxFloatX 40, newI1 45, XScale 2 gives MoveX(10).
        /// </summary>
        public override bool CheckAndSeti1(double newI1)
        {
            return MainWindow.MoveX((newI1 - DiagramWindow.FmaxFloatX) * MainWindow.XScale);
        }

        /// <summary>
        /// The current Y scaler, or null without a Y scale, is passed to the diagram window.
        /// AllAxis resets unconditionally, and any mask lacking the AxisOverlayY flag also triggers
        /// a reset.
        /// </summary>
        public void ResetScales(AxisTypes axis)
        {
            IChartScaler _yscale = yscale != null ? yscale.ChartScaler : null;
            if (axis == AxisTypes.AllAxis)
            {
                DiagramWindow.ResetScales(_yscale);
            }
            if ((axis & AxisTypes.AxisOverlayY) != AxisTypes.AxisOverlayY)
            {
                DiagramWindow.ResetScales(_yscale);
            }
        }
        
        /// <summary>
        /// The stored event is what DrawXY and OnVolatilityLoad later read for the cursor X. When
        /// dragging, lastMouseDownState is updated on each move, so the X and Y shifts are
        /// incremental. Every move requests a redraw so the hover panel follows the cursor.
        /// </summary>
        public override bool ProcessMouseMove(BusinessLayer.Chart.ChartMouseNativeEventArgs e)
        {
            mouseNativeEventArgs = e;
            OnVolatilityLoad();
            if (MouseState == ChartMouseState.Moving)
            {
                double deltaX = lastMouseDownState.X - e.X;
                MainWindow.MoveX(deltaX);

                double deltaY = (e.Location.Y - lastMouseDownState.Y);
                MainWindow.MoveY(deltaY);

                lastMouseDownState = e.Location;
                UpdateCursor(e);
                e.NeedRedraw = true;

            }
            else
            {
                e.NeedRedraw = true;
            }

            return base.ProcessMouseMove(e);
        }

        /// <summary>
        /// Hit testing goes in order: zoom area first, then main window or X scale for a full
        /// reset, then Y scale. Returns false outside all of them so the caller may handle the
        /// click.
        /// </summary>
        public override bool ProcessMouseDoubleClick(BusinessLayer.Chart.ChartMouseNativeEventArgs e)
        {
            if (windowsContainer.zoomRenderer.Rectangle.Contains(e.Location))
            { 
                windowsContainer.zoomRenderer.ProcessMouseDoubleClick(e);
                return true;
            }
            else if (MainWindow.Rectangle.Contains(e.Location) || xscale.Rectangle.Contains(e.Location))
            {
                ResetScales(AxisTypes.AllAxis);
                e.NeedRedraw = true;
                return true;
            }
            else if (yscale.Rectangle.Contains(e.Location))
            {
                ResetScales(AxisTypes.AxisX | AxisTypes.AxisY);
                e.NeedRedraw = true;
                return true;
            }
            return false;
        }

        /// <summary>
        /// The wheel step is scaled by the window width; for example Delta 120 over a 600 pixel
        /// wide client area gives a zoom delta of -0.1. Wheel events outside the client area go to
        /// the base.
        /// </summary>
        public override bool ProcessMouseWheel(BusinessLayer.Native.NativeMouseEventArgs e)
        {
            Rectangle cr = MainWindow.ClientRectangle;
            if (cr.Contains(e.Location))
            {
                double delta = -0.5 * e.Delta / cr.Width;
                MainWindow.ZoomToCursor(delta, e.Location);
                return true;
            }

            return base.ProcessMouseWheel(e);
        }


        #region Data Overlay

        /// <summary>
        /// Reports whether the last UpdateSeries assigned any series.
        /// </summary>
        public override bool HasCorrectData
        {
            get
            {
                return IsDataBlockWork;
            }
        }

        #endregion Data Overlay

        #region Theme | Dispose | Initialization

        /// <summary>
        /// Line i takes color i as a solid line two pixels wide.
        /// </summary>
        public override void OnThemeChanged()
        {
            Color[] colors =
            {
                Application.Instance.Themes.SelectedTheme.Link1Color,
                Application.Instance.Themes.SelectedTheme.Link2Color,
                Application.Instance.Themes.SelectedTheme.Link3Color,
                Application.Instance.Themes.SelectedTheme.Link4Color,
                Application.Instance.Themes.SelectedTheme.Link5Color,
                Application.Instance.Themes.SelectedTheme.ActiveTextColor,
                Application.Instance.Themes.SelectedTheme.AccentTextColor,
                Application.Instance.Themes.SelectedTheme.PrimaryTextColor,
                Application.Instance.Themes.SelectedTheme.BuyColor,
                Application.Instance.Themes.SelectedTheme.SellColor,
            };
            for (int i = 0; i < lines.Count; ++i)
            {

                lines[i].ColorStyleWidth = new ColorStyleWidth(colors[i], LineStyle.Solid, 2);
            }
            base.OnThemeChanged();
        }

        public override void Dispose()
        {
            base.Dispose();
        }

        #endregion Theme | Dispose | Initialization

        #region Draw

        /// <summary>
        /// The X scale is placed as an 18 pixel strip starting one pixel above the main window's
        /// bottom edge, before the base draw; the hover panel is drawn after it so it sits on top.
        /// </summary>
        protected override void DrawBitmap(Graphics gr)
        {
            if (xscale != null && MainWindow != null)
            {
                xscale.Rectangle = new Rectangle(MainWindow.ClientRectangle.X, MainWindow.ClientRectangle.Bottom - 1, MainWindow.ClientRectangle.Width, 18);
            }
            base.DrawBitmap(gr);
            DrawXY(gr);
        }

        /// <summary>
        /// Draws nothing unless data is loaded and the mouse is inside. The cursor X falls back to
        /// 0 without a stored mouse event, and lines whose series finds no data for that X are left
        /// out.
        /// </summary>
        private void DrawXY(Graphics gr)
        {
            if (!IsDataBlockWork || !MouseIn)
            { 
                return;
            } 
            double price = 0;
            if (mouseNativeEventArgs != null)
            {
                price = MainWindow.PointsConverter.GetDataX(mouseNativeEventArgs.X);
            }
            var font = TradingPlatform.PresentationLayer.Plugins.Resources.Fonts.Regular13F;
            List<ov> texts = new List<ov>();
            int start = 10;

            int maxWidth = int.MinValue;
            for (int i = 0; i < lines.Count; ++i)
            {
                if (lines[i].Visible)
                {
                    SeriesData xYSeriesData = (SeriesData)lines[i].Series;

                    EvnorixXYSeriesData currentData = xYSeriesData.FindXYDataByValue(price);
                    if (currentData != null)
                    {
                        var xStr = "X: " + (currentData != null ? currentData.xStr : "N/A");
                        var yStr = "Y: " + (currentData != null ? currentData.yStr : "N/A");

                        string name = xYSeriesData.text;
                        ov v = new ov()
                        {
                            Name = name,
                            Strike = xStr,
                            IV = yStr,
                            Color = lines[i].ColorStyleWidth.Color
                        };
                        texts.Add(v);
                        maxWidth = Math.Max(maxWidth, v.DrawingWidth(gr, font));
                    }
                }
            }

            // The panel starts at (5, 5), is as wide as the widest measured row and 20 pixels per
            // row plus 5 tall; for example three rows give a height of 65.
            Rectangle background = new Rectangle(5, start - 5, maxWidth, texts.Count * 20 + 5);
            // Alpha 200 keeps the panel translucent over the lines.
            gr.FillRectangle(new SolidBrush(Color.FromArgb(200, Application.Instance.Themes.SelectedTheme.SecondaryBackColor)), background);
            for (int i = 0; i < texts.Count; ++i)
            {
                var ov = texts[i];
                // Rows start at x 15, y 10 and step down 20 pixels, each in its line's color.
                gr.DrawString(ov.Name + ov.Strike + ov.IV, TradingPlatform.PresentationLayer.Plugins.Resources.Fonts.Regular13F, new SolidBrush(ov.Color), 15, start);
                start += 20;
            }
        }

        /// <summary>
        /// Holds one hover row; DrawingWidth measures the concatenated text as drawn and adds 10
        /// pixels of padding.
        /// </summary>
        class ov
        {
            string name;
            string strike;
            string iv;
            Color color;
            public string Name { get => name; set => name = value; }
            public string Strike { get => strike; set => strike = value; }
            public string IV { get => iv; set => iv = value; }
            public Color Color { get => color; set => color = value; }

            public int DrawingWidth(Graphics graphics, Font font)
            {
                return (int)(graphics.MeasureString(Name + Strike + IV, font).Width + 10);
            }
        }
        #endregion Draw

        /// <summary>
        /// With no data or the mouse outside, only cacheText is cleared and no event is raised. Any
        /// exception from the conversion or from a subscriber is caught and just clears cacheText.
        /// </summary>
        private void OnVolatilityLoad()
        {
            if (!IsDataBlockWork || !MouseIn)
            {
                cacheText = null;
                return;
            }
            try
            {
                var info = new CalculateOptionInfoWindow()
                {
                    Price = MainWindow.PointsConverter.GetDataX(mouseNativeEventArgs.X),
                };
                OnCalculateOptionInfoWindow?.Invoke(info);
            }
            catch
            {
                cacheText = null;
            }
        }

        /// <summary>
        /// Base handling runs first, then the callback is refreshed and the background marked dirty
        /// so the next draw reflects the leave.
        /// </summary>
        public override void ProcessMouseLeave(BusinessLayer.Native.NativeMouseEventArgs e)
        {
            base.ProcessMouseLeave(e);
            OnVolatilityLoad();
            bg.IsDirty = true;
        }
    }
}
