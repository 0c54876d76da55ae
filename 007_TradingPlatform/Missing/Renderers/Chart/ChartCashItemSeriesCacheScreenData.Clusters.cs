// Chart centre: a screen bar's cluster data (its volume analysis with the symbol and the bar's time), which
// the cash item series builds for the cluster view: the repository's ClusterBarData.
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public partial class ChartCashItemSeriesCacheScreenData
    {
        internal global::ImbalanceData.ClusterBarData volumeAnalysisDataPointsOfInterest;
    }
}
