/*
 * An EvnorixDiagramChart that adds numeric X and Y scales, axis titles, an autoscale renderer and
 * a crosshair, all fed from the series given to the constructor. The crosshair is made in
 * InitWindows, which the base constructor runs before this constructor body. The body then builds
 * the scales and titles, adds them to the container and finally calls SetSerie so they all receive
 * the series. The precision setters turn a digit count into a format string and push it to both
 * the crosshair and the shared scale settings.
 */
using System.Drawing;
using System.Drawing.Drawing2D;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// A components that draws a series in X/Y axle
    /// </summary>
    public class XYAxlesChart : EvnorixDiagramChart, ICrosshairable
    {
        /// <summary>
        /// The auto scale renderer
        /// </summary>
        protected ChartPriceAutoScaleShiftedRenderer autoscaleRenderer;

        /// <summary>
        /// The scale renderer settings
        /// </summary>
        protected ChartNumberScaleRendererSettings scaleSettings;

        /// <summary>
        /// The x scale drawing tool
        /// </summary>
        protected ChartNumberHorizontalScaleRenderer xscale;

        /// <summary>
        /// Axis X label
        /// </summary>
        protected DiagramTitleRenderer bottomTitle;

        /// <summary>
        /// The y scale drawing tool
        /// </summary>
        protected ChartNumberVerticalScaleRenderer yscale;
        /// <summary>
        /// Axis Y label
        /// </summary>
        protected DiagramTitleRenderer leftTitle;

        /// <summary>
        /// The crosshair drawing tool
        /// </summary>
        protected EvnorixDiagramCrossHairRenderer crosshair;

        /// <summary>
        /// Returns the currently selected time zone
        /// </summary>
        public TimeZone CurrentTimeZone => Core.Instance.TimeUtils.SelectedTimeZone;

        /// <summary>
        /// Set some title for axa X
        /// </summary>
        public string XAxleText
        {
            set
            {
                // Null text is ignored, as is any call before the title exists.
                if (value == null || this.bottomTitle == null)
                {
                    return;
                }
                this.bottomTitle.Text = value;
            }
        }

        /// <summary>
        /// Set some title for axa Y
        /// </summary>
        public string YAxleText
        {
            set
            {
                if (value == null || this.leftTitle == null)
                {
                    return;
                }
                this.leftTitle.Text = value;
            }
        }

        private int _xPrecision;
        

        public int XPrecision
        {
            get { return _xPrecision; }
            set
            {
                // An unchanged value returns early, so setting XPrecision to 0 on a new chart
                // leaves the X format string unset, because the field already starts at 0.
                if (_xPrecision == value)
                {
                    return;
                }
                _xPrecision = value;
                // The one format string goes to both the crosshair and the scale settings shared
                // by both axes.
                _xPrecisionStringFormat = FormatStringGenerator.GetFormatWithPrecision(_xPrecision);

                if (crosshair != null)
                {
                    crosshair.xPrecisionStringFormat = _xPrecisionStringFormat;
                }

                if (scaleSettings != null)
                {
                    scaleSettings.StringFormatX = _xPrecisionStringFormat;
                }
            }
        }
       
        private int _yPrecision;
        private string _xPrecisionStringFormat;
        private string _yPrecisionStringFormat;

        public virtual int YPrecision
        {
            get { return _yPrecision; }
            set
            {
                // Same early return as XPrecision: setting 0 on a new chart stores no Y format
                // string.
                if (_yPrecision == value)
                {
                    return;
                }
               _yPrecision = value;
               _yPrecisionStringFormat = FormatStringGenerator.GetFormatWithPrecision(_yPrecision);

               if (crosshair != null)
               {
                   crosshair.yPrecisionStringFormat = _yPrecisionStringFormat;
               }

                if (scaleSettings != null)
                {
                    scaleSettings.StringFormatY = _yPrecisionStringFormat;
                }
            }
        }

        protected XYAxlesChart(INativeWindow window, ChartBaseSeries series)
            : base(window)
        {
            // Replaces the empty converter that the base InitWindows gave the main window.
            this.MainWindow.PointsConverter = PointsCoverterFactory(series);

            this.autoscaleRenderer = new ChartPriceAutoScaleShiftedRenderer();
            this.autoscaleRenderer.UseInAutoScale = true;

            this.bottomTitle = new DiagramTitleRenderer();
            this.bottomTitle.Docking = DockStyle.Bottom;
            // Each title gets a zero size along the edge it docks to: the bottom title is 12 high
            // and the left title 48 wide.
            this.bottomTitle.Size = new Size(0, 12);
            this.bottomTitle.Alignment = ContentAlignment.TopRight;

            this.leftTitle = new DiagramTitleRenderer();
            this.leftTitle.Docking = DockStyle.Left;
            this.leftTitle.Size = new Size(48, 0);
            this.leftTitle.Alignment = ContentAlignment.MiddleLeft;

            // A single settings object serves both scales and is returned by both
            // priceScaleRendererSettings and timeScaleRendererSettings.
            this.scaleSettings = new ChartNumberScaleRendererSettings();

            this.xscale = this.TimeRendererFactory(this.scaleSettings);
            // The x scale is docked at the bottom, so the container reserves space for it; only its
            // 25-pixel height is set.
            this.xscale.Docking = DockStyle.Bottom;
            this.xscale.Size = new Size(0, 25);

            this.yscale = new ChartNumberVerticalScaleRenderer(this.scaleSettings);
            this.yscale.Docking = DockStyle.Left;
            this.yscale.Size = new Size(25, 0);
            // The Y scale gets its scaler from the constructor's series.
            this.yscale.ChartScaler = this.ScalerFactory(series);

            // These join the container's renderers, which SetSerie walks first.
            this.windowsContainer.Renderers.Add(this.autoscaleRenderer);
            this.windowsContainer.Renderers.Add(this.bottomTitle);
            this.windowsContainer.Renderers.Add(this.xscale);
            this.windowsContainer.Renderers.Add(this.leftTitle);
            this.windowsContainer.Renderers.Add(this.yscale);

            // Called last so every renderer created above gets the series.
            this.SetSerie(series);

        }
        
        /// <summary>
        /// Called after constructor. Initializes windows.
        /// </summary>
        protected override void InitWindows()
        {
            base.InitWindows();
            // Runs from the base constructor, before scaleSettings and the scales exist, so
            // CrossHairFactory overrides can't rely on them.
            this.crosshair = this.CrossHairFactory(this);
            // MainThreadRenderers is also walked by SetSerie, so the crosshair gets the series
            // too.
            this.MainWindow.MainThreadRenderers.Add(this.crosshair);
        }

        protected virtual EvnorixDiagramCrossHairRenderer CrossHairFactory(ICrosshairable chart)
        {
            return new  EvnorixDiagramCrossHairRenderer(chart);
        }

        protected virtual ChartNumberHorizontalScaleRenderer TimeRendererFactory(ChartNumberScaleRendererSettings settings)
        {
            return new ChartNumberHorizontalDiscreteScaleRenderer(settings);
        }

        protected virtual IPointsConverter PointsCoverterFactory(ISeries series)
        {
            return new PointsCoverter(this.MainWindow, series);
        }

        protected virtual IChartScaler ScalerFactory(ISeries series)
        {
            return new ChartScalerY(series);
        }

        public override void OnThemeChanged()
        {
            base.OnThemeChanged();
            // The base constructor calls this before scaleSettings is assigned, hence the
            // null-conditional call.
            scaleSettings?.ThemeChanged(true);
        }

        public ChartNumberScaleRendererSettings priceScaleRendererSettings
        {
            get
            {
                return scaleSettings;
            }
        }

        public ChartBaseScaleRendererSettings timeScaleRendererSettings
        {
            get
            {
                return scaleSettings;
            }
        }

        public void TrackCursorInvert()
        {
            if (this.crosshair != null)
            {
                // Each call flips the crosshair's visibility; nothing happens if it was never
                // created.
                this.crosshair.Visible = !this.crosshair.Visible;
            }
        }

        public Rectangle TimeScaleRect => this.xscale.Rectangle;
    }
}
