/*
 * Whether a cluster chart is drawn as clusters or as a histogram.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public enum ClusterChartRendererVisualization
    {
        Cluster,
        Histogram
    }
}
