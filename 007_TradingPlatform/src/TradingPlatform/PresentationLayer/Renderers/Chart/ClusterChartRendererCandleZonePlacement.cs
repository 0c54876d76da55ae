/*
 * Where a cluster chart's candle zone sits: across the full width, or over footprint one or two,
 * each with display text.
 */
using System.ComponentModel;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public enum ClusterChartRendererCandleZonePlacement
    {
        [Description("Full")]
        Full,

        [Description("Footprint #1")]
        Footprint1,

        [Description("Footprint #2")]
        Footprint2
    }
}
