/*
 * What a series chart keeps in place while zooming: the last bar, the middle, or the hovered bar.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public enum SeriesChartZoomingType
    {
        SaveLastBar,
        SaveMiddle,
        SaveHoveredBar
    }
}
