/*
 * Four colors that ChartOverlay copies into its price renderer's up, down, line and high-low
 * brushes and pens.
 */
using System.Drawing;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public class OverlayColorScheme
    {
        public Color BuyColor { get; set; }
        public Color SellColor { get; set; }
        public Color LineColor { get; set; }
        public Color DojiColor { get; set; }
    }
}
