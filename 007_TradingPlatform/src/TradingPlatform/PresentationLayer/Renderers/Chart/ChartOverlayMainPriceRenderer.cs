using System.Drawing;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// Draw the series data, plate, marker, bars and etc on the corresponding window of the overlay chart.
    /// </summary>
    public class ChartOverlayMainPriceRenderer : ChartMainPriceRenderer
    {
        private readonly ChartOverlay overlay;

        /// <summary>
        /// Gets an overlay bar price marker brush.
        /// </summary>
        public SolidBrush MarkerBrush
        {
            get => markerBrush;
            private set => markerBrush = value;
        }
        private SolidBrush markerBrush;

        /// <summary>
        /// Gets an overlay last bar plate brush.
        /// </summary>
        public SolidBrush PlateValueBrush
        {
            get => plateValueBrush;
            private set => plateValueBrush = value;
        }
        private SolidBrush plateValueBrush;

        /// <summary>
        /// Sets and gets the pen for drawing border lines of bars.
        /// </summary>
        public override Pen BarsLineColorPen
        {
            get => base.BarsLineColorPen;
            set
            {
                base.BarsLineColorPen = value;
                // The marker and plate brushes follow the line colour so the marker matches the
                // drawn line.
                MarkerBrush = new SolidBrush(value.Color);
                PlateValueBrush = new SolidBrush(value.Color);
            }
        }

        /// <inheritdoc cref="ChartMainPriceRenderer.LineTickLastPen" />
        public override Pen LineTickLastPen
        {
            get
            {
                return base.LineTickLastPen;
            }
            set
            {
                base.LineTickLastPen = value;
                // The last tick pen also resets the marker and plate brushes; whichever pen was
                // set last decides their colour.
                MarkerBrush = new SolidBrush(value.Color);
                PlateValueBrush = new SolidBrush(value.Color);
            }
        }

        public ChartOverlayMainPriceRenderer(ChartOverlay overlay)
            : base(overlay.Chart)
        {
            this.overlay = overlay;
        }
        protected override void OnChartDrawingTypeChanged(ChartDrawingType chartDrawingType)
        {
            // The new drawing type is stored only on this overlay renderer and is not passed to
            // the main chart.
            this.ChartDrawingType = chartDrawingType;
        }

        /// <summary>
        /// <inheritdoc />
        /// </summary>
        public override void Draw(Graphics gr, ChartWindow window, ChartWindowsContainerBase windowsContainer, object advParams = null)
        {
            // The overlay draws nothing until it is Allowed, even if a series is loaded.
            if (!this.overlay.Allowed)
            {
                return;
            }

            base.Draw(gr, window, windowsContainer, advParams);
        }
    }
}
