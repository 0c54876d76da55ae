// Chart centre: the cluster chart renderer's setting names, label texts, alert texts and icon glyphs: a
// hidden holder whose texts are absent, so each is a marker made from its own name (no text is guessed). The bar
// duration's format is the invariant TimeSpan format; the tick chart is the core's tick aggregation.
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public sealed partial class ClusterChartRenderer
    {
        private const string DURATION_FORMAT = "c";
        private static readonly string LAST_PRICE_AGGREGATION_NAME = nameof(HistoryAggregationTick);
        private const string ALERT_ABOVE = "{ClusterChartRenderer.ALERT_ABOVE}";
        private const string ALERT_BELOW = "{ClusterChartRenderer.ALERT_BELOW}";
        private const string ALERT_PREFIX = "{ClusterChartRenderer.ALERT_PREFIX}";
        private const string ALERT_PRICE_PREFIX = "{ClusterChartRenderer.ALERT_PRICE_PREFIX}";
        private const string ALERT_SEPARATOR = "{ClusterChartRenderer.ALERT_SEPARATOR}";
        private const string ALERT_SOURCE = "{ClusterChartRenderer.ALERT_SOURCE}";
        private const string BAR_DURATION_LABEL = "{ClusterChartRenderer.BAR_DURATION_LABEL}";
        private const string BAR_MARGIN = "{ClusterChartRenderer.BAR_MARGIN}";
        private const string BAR_SIZE_MODE = "{ClusterChartRenderer.BAR_SIZE_MODE}";
        private const string BAR_VISUALIZATION = "{ClusterChartRenderer.BAR_VISUALIZATION}";
        private const string BAR_WIDTH_PERCENT = "{ClusterChartRenderer.BAR_WIDTH_PERCENT}";
        private const string BAR_WIDTH_PIXELS = "{ClusterChartRenderer.BAR_WIDTH_PIXELS}";
        private const string BarMarginRelativeToFootprint = "{ClusterChartRenderer.BarMarginRelativeToFootprint}";
        private const string BarPlacement = "{ClusterChartRenderer.BarPlacement}";
        private const string CandleZoneOnlyImbalance = "{ClusterChartRenderer.CandleZoneOnlyImbalance}";
        private const string CandleZonePlacement = "{ClusterChartRenderer.CandleZonePlacement}";
        private const string CandleZoneVisualization = "{ClusterChartRenderer.CandleZoneVisualization}";
        private const string DELTA_CHANGE_LABEL = "{ClusterChartRenderer.DELTA_CHANGE_LABEL}";
        private const string DELTA_LABEL = "{ClusterChartRenderer.DELTA_LABEL}";
        private const string DIVERGENCE_NEGATIVE_ICON = "{ClusterChartRenderer.DIVERGENCE_NEGATIVE_ICON}";
        private const string DIVERGENCE_POSITIVE_ICON = "{ClusterChartRenderer.DIVERGENCE_POSITIVE_ICON}";
        private const string DRAW_ONLY_IMBALANCE = "{ClusterChartRenderer.DRAW_ONLY_IMBALANCE}";
        private const string ExtendLevels = "{ClusterChartRenderer.ExtendLevels}";
        private const string HIGH_RATIO_LABEL = "{ClusterChartRenderer.HIGH_RATIO_LABEL}";
        private const string LOW_RATIO_LABEL = "{ClusterChartRenderer.LOW_RATIO_LABEL}";
        private const string NotifyDeltaPosColor = "{ClusterChartRenderer.NotifyDeltaPosColor}";
        private const string NotifySignal = "{ClusterChartRenderer.NotifySignal}";
        private const string PLOT_OUT_BARS = "{ClusterChartRenderer.PLOT_OUT_BARS}";
        private const string UseScalingFont = "{ClusterChartRenderer.UseScalingFont}";
        private const string VOLUME_AGGREGATION_NOT_SUPPORTED = "{ClusterChartRenderer.VOLUME_AGGREGATION_NOT_SUPPORTED}";
        private const string VOLUME_LABEL = "{ClusterChartRenderer.VOLUME_LABEL}";
    }
}
