/*
 * Ties a chart window to one overlay and sets where that overlay's left price scale appears. After
 * the base layout, the scale is shown only when this overlay is the chart's active overlay and
 * uses a separate scale; otherwise it is hidden. Dispose clears the overlay link before the base
 * cleanup.
 */
using System.Drawing;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public class ChartOverlayWindow : ChartWindow
    {
        public ChartOverlayWindow(ChartPriceScaleRenderer PriceScaleRenderer, ChartPriceScaleRenderer leftPriceScaleRenderer)
            : base(PriceScaleRenderer, leftPriceScaleRenderer)
        {

        }

        public ChartOverlay Overlay
        {
            get
            {
                return overlay;
            }
            set
            {
                overlay = value;
            }
        }

        private ChartOverlay overlay;

        public override void Dispose()
        {
            this.Overlay = null;
            base.Dispose();
        }

        public override void OnLayout(ChartPriceScaleLayoutInfo info = null)
        {
            base.OnLayout(info);

            if (this.LeftPriceScaleRenderer != null && info != null)
            {
                // Overlay must already be set here, because layout with non-null info reads its
                // chart and scale mode.
                if (this.Overlay.Chart.ActiveOverlay == this.Overlay && this.Overlay.SeparateScale)
                {
                    var rect = this.ClientRectangle;
                    this.LeftPriceScaleRenderer.Visible = true;
                    // The scale starts at x 0 and is raised by PaddingTop, so it also covers the
                    // padding strip above the client area.
                    this.LeftPriceScaleRenderer.Rectangle = new Rectangle(0, rect.Y - this.PaddingTop, info.PreferredWidthScalesLeft, rect.Height + this.PaddingTop);
                }
                else
                {
                    this.LeftPriceScaleRenderer.Visible = false;
                }
            }
        }
    }
}
