/*
 * How a cluster chart draws its bar: not at all, as open-close, as high-low, or as a full candle,
 * each with display text.
 */
using System.ComponentModel;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public enum ClusterChartRendererBarVisualization
    {
        [Description("None")]
        None,

        [Description("Open Close")]
        OpenClose,

        [Description("High Low")]
        HighLow,

        [Description("Candle")]
        Candle
    }
}
