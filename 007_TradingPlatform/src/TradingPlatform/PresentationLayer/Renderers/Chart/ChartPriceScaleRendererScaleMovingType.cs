/*
 * Ways a price scale can be moved: zoomed, panned, or a custom mode.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public enum ChartPriceScaleRendererScaleMovingType
    {
        Zoom,
        Pan,
        Custom
    }
}
