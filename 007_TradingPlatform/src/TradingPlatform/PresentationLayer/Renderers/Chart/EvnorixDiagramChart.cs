/*
 * A chart with one DiagramWindowContainer holding one main window, through which a single series
 * is handed to every renderer. The constructor builds the windows through overridable factories
 * and then applies the theme brush. That brush fills the container before the base drawing runs. A
 * left press inside the window that the base does not handle starts a Moving state with mouse
 * capture, which the next mouse-up clears. For scrolling it reports no extra bars on either side,
 * and zoom goes to the main window.
 */
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// Represents a chart control for rendering and interacting with diagram-based visualizations, supporting customizable windows, series, and drawing logic.
    /// </summary>
    public class EvnorixDiagramChart : ChartBase, IScrollableChart, ISeriesZoomableChart
    {
        /// <summary>
        /// LastMousePosition reads this; while it is null the position is null.
        /// </summary>
        internal ChartMouseNativeEventArgs mouseNativeEventArgs;

        /// <summary>
        /// container for all windows inside chart
        /// </summary>
        protected DiagramWindowContainer windowsContainer;

        /// <summary>
        /// Main window for drawing
        /// </summary>
        public ChartWindow MainWindow;

        private ChartBaseSeries diagramSeries;

        /// <summary>
        /// Replaced by a new brush on every theme change, so a color set through ClearColor lasts
        /// only until the next theme change.
        /// </summary>
        private SolidBrush brSecondaryBackColor;
        
        public virtual Color ClearColor
        {
            set { brSecondaryBackColor.Color = value; }
        }

        /// <summary>
        /// Gets the series drawn by the diagram.
        /// </summary>
        protected ChartBaseSeries DiagramSeries
        {
            get { return this.diagramSeries; }
        }

        /// <summary>
        /// Sets the serie.
        /// </summary>
        public void SetSerie(ChartBaseSeries serie)
        {
            // The series goes to the container's renderers, the main window's renderers and its
            // main-thread renderers, in that order.
            this.diagramSeries = serie;

            foreach (ChartBaseRenderer renderer in this.windowsContainer.Renderers)
            {
                this.SetSerie(renderer, serie);
            }

            foreach (ChartBaseRenderer renderer in this.MainWindow.Renderers)
            {
                this.SetSerie(renderer, serie);
            }

            foreach (ChartBaseRenderer renderer in this.MainWindow.MainThreadRenderers)
            {
                this.SetSerie(renderer, serie);
            }
        }

        /// <summary>
        /// Sets the serie.
        /// </summary>
        public void SetSerie(ChartBaseRenderer renderer, ChartBaseSeries serie)
        {
            renderer.Series = serie;

            // Composite renderers are descended recursively, so nested sub-renderers at any depth
            // get the same series.
            ChartCompositeRenderer compositeRenderer = renderer as ChartCompositeRenderer;
            if (compositeRenderer != null)
            {
                foreach (ChartBaseRenderer subRenderer in compositeRenderer.Renderers)
                {
                    this.SetSerie(subRenderer, serie);
                }
            }
        }

        /// <summary>
        /// Gets or sets the last <see cref="MouseState">MouseState</see>.
        /// </summary>
        internal ChartMouseState MouseState { get; set; }
        
        /// <summary>
        /// The <see cref="System.Drawing.Point"/> location of cursor at last mouse down event.
        /// </summary>
        protected Point lastMouseDownState;

        /// <summary>
        /// Initializes a new instance of the <see cref="EvnorixDiagramChart"/> class.
        /// </summary>
        public EvnorixDiagramChart(INativeWindow window):base(window)
        {
            // InitWindows is a virtual call, so a derived override runs here, before the derived
            // constructor body. The theme is applied only after the windows exist.
            this.InitWindows();
            OnThemeChanged();
        }

        /// <summary>
        /// Called after constructor. Initializes windows.
        /// </summary>
        protected virtual void InitWindows()
        {
            this.windowsContainer = new DiagramWindowContainer();
            // This placeholder size is replaced by the chart's w and h in LayoutWindowsContainers.
            this.windowsContainer.Rectangle = new Rectangle(0, 0, 100, 100);

            this.WindowsContainers.Add(this.windowsContainer); //there is only one container in diagram

            // The base factory passes the price scale renderer through and gives the window no
            // tool renderer.
            ChartWindow window = this.ChartWindowFactory(null, null);

            window.PaddingRight = 0;

            // XYAxlesChart's constructor replaces this converter with one built from its series.
            window.PointsConverter = new PointsCoverterEmpty();

            this.MainWindow = window;
            // MainWindow and the container's mainWindow refer to the same window.
            this.windowsContainer.mainWindow = window;

            this.windowsContainer.Windows.Add(window);

            // The zoom renderer uses the shared command processor, so its commands go into the
            // same history as other charts using SharedChartCommandProcessor; both it and the
            // scroller start hidden.
            this.windowsContainer.zoomRenderer = new ChartZoomRenderer(this, new SharedChartCommandProcessor(), ModifierKeys, null);
            this.windowsContainer.zoomRenderer.Visible = false;

            this.windowsContainer.scrollerRenderer = this.ChartScrollerRendererFactory(this, ModifierKeys);
            this.windowsContainer.scrollerRenderer.Visible = false;
        }

        /// <summary>
        /// Created and returns the main window.
        /// </summary>
        protected virtual ChartWindow ChartWindowFactory(ChartPriceScaleRenderer priceScaleRenderer, ChartToolRenderer toolsRenderer)
        {
            return new ChartWindow(priceScaleRenderer, null);
        }

        protected virtual ChartScrollerRenderer ChartScrollerRendererFactory(IScrollableChart chart, IModifierKeys modifiersKey)
        {
            return new ChartScrollerRenderer(chart, modifiersKey, null);
        }

        /// <summary>
        /// Recalculate rectangles for each window  depending on bounds and top/bottom/left/right renders. 
        /// </summary>
        public override void LayoutWindowsContainers()
        {
            // The container takes the chart's size before the base layout runs, so the layout
            // works from current bounds.
            this.windowsContainer.Rectangle.Width = this.w;
            this.windowsContainer.Rectangle.Height = this.h;
            base.LayoutWindowsContainers();
        }

        /// <summary>
        /// Draws the back buffer.
        /// </summary>
        /// <param name="gr">The target <see cref="Graphics"/>.</param>
        protected override void DrawBitmap(Graphics gr)
        {
            // The background is painted first, so base drawing goes on top of it.
            this.DrawBackground(gr);
            base.DrawBitmap(gr);
        }
        
        /// <summary>
        /// Draws the background.
        /// </summary>
        protected virtual void DrawBackground(Graphics gr)
        {
            gr.FillRectangle(this.brSecondaryBackColor, this.windowsContainer.Rectangle);
        }
        
        /// <summary>
        /// Recreates the background brush from the selected theme.
        /// </summary>
        public override void OnThemeChanged()
        {
            this.brSecondaryBackColor = new SolidBrush(Application.Instance.Themes.SelectedTheme.SecondaryBackColor);
            base.OnThemeChanged();
        }

        /// <summary>
        /// Disposes the chart 
        /// </summary>
        public override void Dispose()
        {
            this.diagramSeries = null;
            base.Dispose();
        }


        /// <summary>
        /// Gets a value indicating whether the chart has series data to draw.
        /// </summary>
        public override bool HasCorrectData
        {
            get
            {
                // True only when a series is set and both its Count and Length are positive.
                return this.diagramSeries != null &&
                       this.diagramSeries.Count > 0 &&
                       this.diagramSeries.Length > 0;
            }
        }

        protected override object GetAdvancedParamsForRenderer(Graphics gr)
        {
            return new ChartRendererDrawingAdvancedParams
            {
                CursorPosition = this.CursorPosition,
                HoverWindowXValue = this.HoverWindowXValue,
                HoverWindowYValue = this.HoverWindowYValue,
                LayoutInfo = this.GetChartPriceScaleLayoutInfo(gr)
            };
        }

        /// <summary>
        /// Rejects negative values, a missing series, or one where newI1 plus MainWindow.im exceeds
        /// Count, and truncates only after checking. With Count 100 and im 30, 70 passes, 70.9
        /// fails because 100.9 is over 100, and 69.5 passes and stores 69.
        /// </summary>
        public virtual bool CheckAndSeti1(double newI1)
        {
            if (newI1 < 0)
            {
                return false;
            }
            if (this.diagramSeries == null)
            {
                return false;
            }
            if (newI1 + this.MainWindow.im > this.diagramSeries.Count)
            {
                return false;
            }
            this.MainWindow.i1 = (int)newI1;

            return true;
        }
        #region IScrollableChart implementation

        ChartWindow IScrollableChart.MainWindow
        {
            get { return this.MainWindow; }
        }

        /// <summary>
        /// Reports no bars beyond the right or left edge.
        /// </summary>
        int IScrollableChart.BarsToRight
        {
            get { return 0; }
        }

        int IScrollableChart.BarsToLeft
        {
            get { return 0; }
        }

        public virtual void ZoomIn()
        {
            if (this.MainWindow != null)
            {
                this.MainWindow.ZoomIn(true);
            }
        }

        public virtual void ZoomOut()
        {
            if (this.MainWindow != null)
            {
                this.MainWindow.ZoomOut(true);
            }
        }

        public virtual void ZoomToRectangle(Rectangle rect, Point startPoint)
        {
            
        }

        ChartWindowsContainerBase IScrollableChart.WindowsContainer
        {
            get { return this.windowsContainer; }
        }
        #endregion

        #region IMouseDevice

        public override bool ProcessMouseDown(ChartMouseNativeEventArgs e)
        {
            // The press location is stored before the base runs, whether or not the base handles
            // it.
            this.lastMouseDownState = e.Location;
            bool handled = base.ProcessMouseDown(e);
            bool needMouseCapture = e.NeedMouseCapture;

            // Moving starts only for an unhandled left press inside the target window, with the
            // main window used when the event names none. Capture is also taken when the base
            // asked for it through NeedMouseCapture. The return value reflects only the base's
            // result.
            if (!handled)
            {
                IChartWindow currentWindow = e.Window ?? this.MainWindow;
                if (e.Button == MouseButtons.Left)
                {
                    if (currentWindow.ClientRectangle.Contains(e.Location))
                    {
                        this.MouseState = ChartMouseState.Moving;
                        needMouseCapture = true;
                    }
                }
            }

            if (needMouseCapture)
            {
                this.NativeControl.CaptureMouse();
            }

            return handled;
        }

        public override bool ProcessMouseUp(ChartMouseNativeEventArgs e)
        {
            // State is reset and capture released on every mouse-up, whether or not the base
            // handled it.
            bool handled = base.ProcessMouseUp(e);

            this.MouseState = ChartMouseState.None;

            this.NativeControl.ReleaseMouseCapture();

            return handled;
        }

        #endregion
        private SeriesChartZoomingType zoomingType;
        public SeriesChartZoomingType ZoomingType
        {
            get => this.zoomingType;
            set => this.zoomingType = value;
        }

        public Point? LastMousePosition => this.mouseNativeEventArgs?.Location;
    }
}
