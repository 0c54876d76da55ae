/*
 * Kinds of chart window that a price scale renderer can belong to.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public enum ChartPriceScaleRendererWindowType
    {
        Main,
        Overlay,
        Indicator,
        IndicatorOverlay
    }
}
