/*
 * Builds a one-container chart that shows a single series against index-based X positions. The
 * constructor first calls InitWindows, which creates the container, the main window, the scroller
 * and zoom renderers and the crosshair. It then installs the points converter, the shared scale
 * settings, the X and Y scale renderers and the axis titles, and finally SetSerie hands the series
 * to every renderer. The horizontal position is the main window's i1: CheckAndSeti1 and DrawBitmap
 * clamp it against the series count and im and copy it to the other windows, and a left-button
 * drag pans by changing it. Virtual factory methods let subclasses swap the window, converter,
 * scaler and renderers.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Config.Panels;
using TradingPlatform.PresentationLayer.Drawing;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using TradingPlatform.PresentationLayer.Renderers.Chart.Renderers;
using TradingPlatform.PresentationLayer.Renderers.Chart.Renderers.ScaleRenderers;
using TradingPlatform.PresentationLayer.Renderers.Chart.Renderers.StyledRenderers;
using TradingPlatform.BusinessLayer.Settings.Provider;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public partial class SeriesChart : ChartBase, IScrollableChart, ICrosshairable, ISeriesZoomableChart

    {
        protected ChartWindow mainWindow;
        protected SeriesChartWindowContainer windowsContainer;

        protected ChartNumberScaleRendererSettings scaleSettings;
        protected ChartNumberHorizontalScaleRenderer xscale;
        protected ChartNumberVerticalScaleRenderer yscale;

        protected ChartPriceAutoScaleShiftedRenderer autoscaleRenderer;

        protected DiagramTitleRenderer bottomTitle;
        protected DiagramTitleRenderer leftTitle;

        protected EvnorixDiagramCrossHairRenderer crosshair;

        /// <summary>
        /// Only a non-null series with at least one item counts as drawable data.
        /// </summary>
        public override bool HasCorrectData => сhartBaseSeries != null && сhartBaseSeries.Count > 0;


        public int XScale
        {
            get => (int)mainWindow.XScale;
            set
            {
                // i1 is clamped again against the last index right after the scale changes; the
                // setter needs a series, since it reads its Count.
                mainWindow.CheckAndSetXScale(value);
                CheckAndSeti1(сhartBaseSeries.Count - 1);
            }
        }

        private SeriesChartZoomingType сhartZoomingType;

        public SeriesChartZoomingType ZoomingType
        {
            get => сhartZoomingType;
            set => сhartZoomingType = value;
        }


        public System.Drawing.Point? LastMousePosition => lastMouseEventArgs?.Location;


        private SolidBrush solidBrush;

        public ChartWindow MainWindow => mainWindow;
        public ChartWindowsContainerBase WindowsContainer => windowsContainer;

        public string XAxleText
        {
            set
            {
                // Null text or a missing title leaves the current text in place.
                if (value == null || bottomTitle == null)
                    return;
                bottomTitle.Text = value;
            }
        }


        public string YAxleText
        {
            set
            {
                if (value == null || leftTitle == null)
                    return;
                leftTitle.Text = value;
            }
        }

        public Color ClearColor
        {
            set => solidBrush.Color = value;
        }


        ChartBaseSeries сhartBaseSeries;


        protected ChartBaseSeries DiagramSeries => 
            this.сhartBaseSeries;

        /// <summary>
        /// Stores the series and pushes it into the container's renderers, into the main window's
        /// renderers and main-thread renderers, and into every renderer of every window. The main
        /// window is also in the container's window list, so its renderers receive the same value
        /// twice.
        /// </summary>
        public void SetSerie(ChartBaseSeries serie)
        {
            сhartBaseSeries = serie;
            
            foreach (var window in windowsContainer.Renderers)
                SetSerie(window, serie);

            foreach (var window in mainWindow.Renderers)
                SetSerie(window, serie);

            foreach (var window in mainWindow.MainThreadRenderers)
                SetSerie(window, serie);

            for (var i = 0; i < windowsContainer.Windows.Count; ++i)
                for (var j = 0; j < windowsContainer.Windows[i].Renderers.Count; ++j)
                    SetSerie(windowsContainer.Windows[i].Renderers[j], serie);
        }
        
        public void SetSerie(ChartBaseRenderer renderer, ChartBaseSeries serie)
        {
            renderer.Series = serie;
            // Composite renderers are walked recursively so that nested renderers get the same
            // series.
            if (renderer is ChartCompositeRenderer chartComposite)
                foreach (var item in chartComposite.Renderers)
                    SetSerie(item, serie);
        }


        protected SeriesChart(TradingPlatform.PresentationLayer.Plugins.INativeWindow window, ChartBaseSeries series) : base(window)
        {
            solidBrush = new SolidBrush(TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.SecondaryBackColor);

            // InitWindows must run first because it creates mainWindow, which the default
            // converter factory needs. The converter set here replaces the empty one that
            // InitWindows installed.
            InitWindows();
            mainWindow.PointsConverter = PointsCoverterFactory(series);

            autoscaleRenderer = new ChartPriceAutoScaleShiftedRenderer();
            autoscaleRenderer.UseInAutoScale = true;


            // One settings object serves both scales and is also returned as the price and time
            // scale settings.
            scaleSettings = new ChartNumberScaleRendererSettings();
            scaleSettings.StringFormatX = FormatStringGenerator.GetFormatWithPrecision(0, g.qf.냐());
            xscale = TimeRendererFactory(scaleSettings);
            xscale.Docking = DockStyle.Bottom;
            xscale.Size = new Size(0, 25);

            // The Y scaler is built from the constructor's series, and a later SetSerie does not
            // replace it.
            yscale = new ChartNumberVerticalScaleRenderer(scaleSettings)
            {
                Docking = DockStyle.Left,
                Size = new Size(25, 0),

                ChartScaler = ScalerFactory(series)
            };

            windowsContainer.Renderers.Add(autoscaleRenderer);
            windowsContainer.Renderers.Add(xscale);
            windowsContainer.Renderers.Add(yscale);

            // Subclass hook that runs after the scales are added and before the titles.
            InitDrawingRenderers();


            bottomTitle = new DiagramTitleRenderer
            {
                Docking = DockStyle.Bottom,
                Size = new Size(0, 15),
                Alignment = ContentAlignment.TopRight,
                DrawBackground = false
            };

            leftTitle = new DiagramTitleRenderer
            {
                Docking = DockStyle.Left,
                Size = new Size(48, 0),
                Alignment = ContentAlignment.TopLeft,
                UseRotation = false,
                DrawBackground = false
            };


            mainWindow.Renderers.Add(leftTitle);
            mainWindow.Renderers.Add(bottomTitle);


            // Runs last so that every renderer added above, titles included, receives the series.
            SetSerie(series);
        }

        protected virtual void InitWindows()
        {
            windowsContainer = WindowContainerFactory();
            // A placeholder size; LayoutWindowsContainers later sets the real width and height.
            windowsContainer.Rectangle = new Rectangle(0, 0, 100, 100);

            WindowsContainers.Add(windowsContainer);

            mainWindow = ChartWindowFactory(null, null);
            mainWindow.PaddingRight = 0;

            // An empty converter that stays in place until the constructor installs the one from
            // PointsCoverterFactory.
            mainWindow.PointsConverter = new PointsCoverterEmpty();

            windowsContainer.mainWindow = mainWindow;
            windowsContainer.Windows.Add(mainWindow);

            windowsContainer.zoomRenderer = new ChartZoomRenderer(this, new Commands.ChartCommandProcessor(), ModifierKeys, timeScaleRendererSettings) { Visible = true };

            var scrollerRenderer = windowsContainer.scrollerRenderer = ChartScrollerRendererFactory(this, ModifierKeys);
            scrollerRenderer.Visible = true;
            scrollerRenderer.DisableBackground = true;

            windowsContainer .Renderers.Add( scrollerRenderer);
            windowsContainer.Renderers.Add(windowsContainer.zoomRenderer);

            // Lays out the windows once the scroller and zoom renderers are in place.
            windowsContainer.LayoutWindows();

            crosshair = EvnorixCrosshairFactory();
            mainWindow.MainThreadRenderers.Add(crosshair);
        }

        protected virtual void InitDrawingRenderers() { }


        protected virtual EvnorixDiagramCrossHairRenderer EvnorixCrosshairFactory() => new EvnorixDiagramCrossHairRenderer(this);

        protected virtual ChartWindow ChartWindowFactory(ChartPriceScaleRenderer priceScaleRenderer, ChartToolRenderer toolsRenderer) =>
            new ChartWindow(priceScaleRenderer, null);

        protected virtual ChartScrollerRenderer ChartScrollerRendererFactory(IScrollableChart chart, TradingPlatform.PresentationLayer.Plugins.IModifierKeys modifiersKey) =>
            new ChartScrollerRenderer(chart, modifiersKey, timeScaleRendererSettings);

        protected virtual ChartNumberHorizontalScaleRenderer TimeRendererFactory(ChartNumberScaleRendererSettings settings) =>
            new ChartNumberHorizontalDiscreteScaleRenderer(settings);

        protected virtual IPointsConverter PointsCoverterFactory(ISeries series) =>
            new PointsCoverterI1IsRight(mainWindow, series);

        protected virtual IChartScaler ScalerFactory(ISeries series) =>
                new ChartScalerY(series);

        protected virtual SeriesChartWindowContainer WindowContainerFactory() => new SeriesChartWindowContainer();


        protected override void DrawBitmap(Graphics gr)
        {
            if (сhartBaseSeries != null)
            {

                // Clamps i1 before drawing. It is raised to im when Count - 1 exceeds im, lowered
                // to Count when above it, and set to Count - 1 when Count - 1 is below im.
                // Example: with Count 10, im 20 and i1 10, the first two rules do not apply and
                // the third gives 9.
                if (mainWindow.i1 < mainWindow.im && сhartBaseSeries.Count - 1 > mainWindow.im)
                {
                    mainWindow.i1 = (int)mainWindow.im;
                }
                if (mainWindow.i1 > сhartBaseSeries.Count && сhartBaseSeries.Count > 0)
                {
                    mainWindow.i1 = сhartBaseSeries.Count;
                }
                if (сhartBaseSeries.Count - 1 < mainWindow.im)
                {
                    mainWindow.i1 = сhartBaseSeries.Count - 1;
                }
            }

            // Index 0 is skipped as the main window; the other windows take its i1 and XScale so
            // that all windows scroll together.
            for (var i = 1; i < windowsContainer.Windows.Count; ++i)
            {
                windowsContainer.Windows[i].i1 = mainWindow.i1;
                windowsContainer.Windows[i].XScale = mainWindow.XScale;
            }

            // The background is filled over the whole container before the base draws the
            // renderers on top.
            gr.FillRectangle(solidBrush, windowsContainer.Rectangle);
            base.DrawBitmap(gr);
        }


        public override void OnThemeChanged()
        {
            base.OnThemeChanged();

            solidBrush.Color =TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.SecondaryBackColor;

            scaleSettings?.ThemeChanged(true);
        }


        public override void LayoutWindowsContainers()
        {
            // The container takes the chart's size w by h before the base lays out its containers.
            windowsContainer.Rectangle.Width = w;
            windowsContainer.Rectangle.Height = h;
            base.LayoutWindowsContainers();
        }


        public override void UpdateCursor(ChartMouseNativeEventArgs? e = null)
        {
            base.UpdateCursor(e);
        }


        protected override object GetAdvancedParamsForRenderer(Graphics gr)
        {
            // Bundles the cursor position, the hover values and the price scale layout for the
            // renderers to use while drawing.
            var res = new ChartRendererDrawingAdvancedParams()
            {
                CursorPosition = CursorPosition,
                HoverWindowXValue = HoverWindowXValue,
                HoverWindowYValue = HoverWindowYValue,
                LayoutInfo = GetChartPriceScaleLayoutInfo(gr),
            };
            return res;
        }

        /// <summary>
        /// Clamps a requested i1 and applies it to the main window and every other window. The
        /// request is capped at Count, raised to im when Count - 1 exceeds im, and set to Count - 1
        /// when Count - 1 is below im. Example: with Count 100 and im 30, a request of 10 gives 30.
        /// Returns true only when the value changed.
        /// </summary>
        public virtual bool CheckAndSeti1(double newI1)
        {
            var serie = сhartBaseSeries;

            if (serie == null || serie.Count < 0)
                return false;
            if (newI1 > serie.Count)
                newI1 = serie.Count;
            if (newI1 < mainWindow.im && serie.Count - 1 > mainWindow.im)
            {
                newI1 = (int)mainWindow.im;
            }
            if (serie.Count - 1 < mainWindow.im)
                newI1 = serie.Count - 1;
            if (newI1 > serie.Count)
                newI1 = serie.Count;

            if (mainWindow.i1 != newI1)
            {
                // StickToEnd is true only when the result lands on the last index, and the other
                // windows copy it.
                mainWindow.StickToEnd = newI1 == serie.Count - 1;
                // Fractional requests, such as those from ScrollByProportion, are truncated here.
                mainWindow.i1 = (int)newI1;
                for (var i = 0; i < windowsContainer.Windows.Count; ++i)
                {
                    if (windowsContainer.Windows[i] != mainWindow)
                    {
                        windowsContainer.Windows[i].StickToEnd = mainWindow.StickToEnd;
                        windowsContainer.Windows[i].i1 = mainWindow.i1;
                    }
                }
                return true;
            }
            return false;
        }

        public int BarsToRight => 0;
        public int BarsToLeft => 0;

        public void ZoomToRectangle(Rectangle rect, Point startPoint)
        {
        }


        public ChartNumberScaleRendererSettings priceScaleRendererSettings => scaleSettings;

        public ChartBaseScaleRendererSettings timeScaleRendererSettings => scaleSettings;

        public void TrackCursorInvert() { }

        public Rectangle TimeScaleRect => xscale.Rectangle;
        public TradingPlatform.BusinessLayer.TimeZone CurrentTimeZone => Core.Instance.TimeUtils.SelectedTimeZone;

        private ChartMouseState mouseState = ChartMouseState.None;

        internal ChartMouseNativeEventArgs lastMouseEventArgs;

        public override bool ProcessMouseMove(ChartMouseNativeEventArgs e)
        {
            var result = false;
            lastMouseEventArgs = e;
            if (mouseState == ChartMouseState.Moving)
            {
                // Pixels become bars through division by the width of one bar,
                // ClientRectangle.Width / im. Example: a width of 600 and im of 60 give 10 pixels
                // per bar, so a 40-pixel drag to the right moves i1 from 100 to 96. Dragging right
                // lowers i1.
                double deltaX = (e.Location.X - startDraggingPosition.X) / (mainWindow.ClientRectangle.Width / mainWindow.im);

                CheckAndSeti1((int)Math.Round(startI - deltaX));
                UpdateCursor(e);
                result = true;
                e.NeedRedraw = true;
            }
            else
                result = base.ProcessMouseMove(e);
            // A redraw is requested on every move, whether dragging or not.
            e.NeedRedraw = true;
            return result;
        }


        private Point startDraggingPosition;
        private int startI;
        private double startMax;
        private double startMin;

        public override bool ProcessMouseDown(ChartMouseNativeEventArgs e)
        {
            startDraggingPosition = e.Location;

            // The base gets the first chance, and panning starts only when it did not handle the
            // press.
            var result = base.ProcessMouseDown(e);

            var needMouseCapture = e.NeedMouseCapture;
            if (!result)
            {
                // When the event carries no window, the main window is used.
                var window = (ChartWindow?)e.Window ?? mainWindow;

                if (e.Button == MouseButtons.Left)
                {
                    if (window.ClientRectangle.Contains(e.Location))
                    {
                        // Records the starting i1 from which ProcessMouseMove offsets the drag.
                        startI = mainWindow.i1;
                        startMax = window.FmaxFloatY;
                        startMin = window.FminFloatY;
                        mouseState = ChartMouseState.Moving;
                        result = true;
                        needMouseCapture = true;
                    }
                }
            }

            // The mouse is captured when the base asked for it or a pan began, so the drag keeps
            // receiving moves outside the control.
            if (needMouseCapture)
            {
                NativeControl.CaptureMouse();
            }

            return result;
        }


        public override bool ProcessMouseUp(ChartMouseNativeEventArgs e)
        {
            var result = base.ProcessMouseUp(e);
            // Any drag ends on release, and capture is released whether or not it was taken.
            mouseState = ChartMouseState.None;
            bg.IsDirty = true;

            NativeControl.ReleaseMouseCapture();

            return result;
        }


        internal static void ScrollByProportion(IScrollableChart chart, double startIndex, int totalCount, double range, double delta)
        {
            // The denominator reduces to range, so factor = (totalCount - startIndex) / range.
            // Example: totalCount 100, startIndex 80 and range 20 give a factor of 1, and a delta
            // of 5 then asks for i1 85.
            double factor = (totalCount - startIndex) / (totalCount - (totalCount - range));
            chart.CheckAndSeti1(startIndex + factor * delta);
        }
    }
}
