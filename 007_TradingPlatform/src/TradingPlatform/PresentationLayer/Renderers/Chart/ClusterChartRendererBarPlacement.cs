/*
 * Where a cluster chart places its bar: at the left or right, or centred on the cluster or on
 * footprint one or two. Each choice has a Description for display.
 */
using System.ComponentModel;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public enum ClusterChartRendererBarPlacement
    {
        [Description("Left")]
        Left,

        [Description("Centered on Cluster")]
        CenteredOnCluster,

        [Description("Right")]
        Right,

        [Description("Centered on Footprint #1")]
        CenteredOnFootprint1,

        [Description("Centered on Footprint #2")]
        CenteredOnFootprint2
    }
}
