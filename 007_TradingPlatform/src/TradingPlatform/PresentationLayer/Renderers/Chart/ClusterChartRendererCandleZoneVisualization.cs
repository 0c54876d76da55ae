/*
 * How a cluster chart draws its candle zone. The choices match the bar visualization enum but come
 * in a different order, so casting between the two by number gives the wrong member.
 */
using System.ComponentModel;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public enum ClusterChartRendererCandleZoneVisualization
    {
        [Description("None")]
        None,

        [Description("Candle")]
        Candle,

        [Description("Open Close")]
        OpenClose,

        [Description("High Low")]
        HighLow
    }
}
