/*
 * Whether cluster chart bars are sized by percentage or use a fixed size.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public enum ClusterChartRendererBarSizeMode
    { 
        Percentage,
        Fixed
    }
}
