/*
 * Whether a trade billet shows only a marker, or a marker with a label.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public enum ChartTradingToolsTradeBilletDisplayType
    {
        Marker, 
        MarkerAndLabel,
    }
}
