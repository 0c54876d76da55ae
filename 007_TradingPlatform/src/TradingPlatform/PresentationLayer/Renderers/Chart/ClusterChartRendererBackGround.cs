/*
 * Background colouring choices for a cluster chart. Custom is pinned at 5, so ColoringByDataType
 * follows as 6 and no member has the value 4.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public enum ClusterChartRendererBackGround
    {
        None,
        ColoringByVolume,
        ColoringByTrades,
        ColoringByDelta,
        Custom = 5,
        ColoringByDataType
    }
}
