// Chart centre: the cluster chart hands the profile renderer its bars' imbalance marks (one value, the
// cluster chart's name and the renderer's).
using TradingPlatform.PresentationLayer.Renderers.Chart;

namespace TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile
{
    public partial class VolumeProfileRendererData
    {
        internal ClusterChartStackedZonesData StackedZonesData { get; set; }

        internal TradingPlatform.PresentationLayer.Plugins.Shared.PriceScaleDescriptor IMBALANCE_ZONE_COLOR_INFO => StackedZonesData;
    }
}
