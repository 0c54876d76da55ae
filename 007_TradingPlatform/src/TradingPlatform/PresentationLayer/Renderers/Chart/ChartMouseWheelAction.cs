/*
 * Choices for what the mouse wheel does on a chart, each with a Description text for display; None
 * comes last, so its value is 5.
 */
using System.ComponentModel;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public enum ChartMouseWheelAction
    {
        [Description("Scroll")]
        Scroll,

        [Description("Zoom")]
        Zoom,

        [Description("Price Zoom")]
        PriceZoom,

        [Description("Zoom to cursor")]
        ZoomToCursor,

        [Description("Price Scroll")]
        PriceScroll,

        [Description("None")]
        None
    }
}
