/*
 * Sides a price scale can be drawn on; Right is 0, the enum's default.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public enum ChartPriceScaleRendererAlignment
    {
        Right,
        Left
    }
}
