using System.Drawing;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// Draws the price scale of an overlay.
    /// </summary>
    public class ChartOverlayPriceScaleRenderer : ChartPriceScaleRenderer
    {
        private readonly ChartOverlay overlay;

        /// <summary>
        /// The scale is formatted with the overlay symbol, not the main chart symbol; null once the
        /// overlay is disposed.
        /// </summary>
        protected override Symbol RelatedSymbol => this.overlay?.Symbol;

        /// <summary>
        /// Initializes a new instance of the <see cref="ChartOverlayPriceScaleRenderer"/> class.
        /// </summary>
        /// <param name="chart">The chart.</param>
        /// <param name="overlay">The overlay whose scale is drawn.</param>
        /// <param name="windowType">Type of the window.</param>
        /// <param name="assignedCashItemSeriesSettings">The series settings used by the scale.</param>
        public ChartOverlayPriceScaleRenderer(Chart chart, ChartOverlay overlay, ChartPriceScaleRendererWindowType windowType = ChartPriceScaleRendererWindowType.Main, ChartCashItemSeriesSettings assignedCashItemSeriesSettings = null)
            : base(chart, windowType, assignedCashItemSeriesSettings)
        {
            this.overlay = overlay;
        }

        /// <summary>
        /// Draws the price scale when the overlay is valid and allowed.
        /// </summary>
        /// <param name="gr">The graphics.</param>
        /// <param name="window">The window.</param>
        /// <param name="windowsContainer">The windows container.</param>
        /// <param name="advParams">The parameters.</param>
        public override void Draw(Graphics gr, ChartWindow window, ChartWindowsContainerBase windowsContainer, object advParams = null)
        {
            // Unlike the price renderer, the scale also needs a valid symbol, since it is
            // formatted with the symbol's settings.
            if (!this.overlay.IsValid || !this.overlay.Allowed)
            {
                return;
            }

            base.Draw(gr, window, windowsContainer, advParams);
        }
    }
}
