using System;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// What the volume-analysis screen opens on (under "PARAMETER"): the analysis kind, its renderer(s) or settings
    /// set, the chart and the symbol's volume type; for VIP analysis also the chart refresh, sessions and time zone.
    /// Written from its callers (VolumeAnalysisScreen, ChartPanel's VolumeAnalisisBar).
    /// </summary>
    public class VolumeAnalysisParameters
    {
        public VolumeAnalysisPluginType Type { get; set; }

        public object Parameter { get; set; }

        public object Chart { get; set; }

        public SymbolVolumeType SymbolVolumeType { get; set; }

        public Action RefreshChart { get; set; }

        public ISessionsContainer SessionsContainer { get; set; }

        public TradingPlatform.BusinessLayer.TimeZone CurrentTimezone { get; set; }
    }

    /// <summary>
    /// The volume-analysis screen's kinds. The chart panel names some kinds without the "Chart" suffix: the same values.
    /// </summary>
    public enum VolumeAnalysisPluginType
    {
        ClusterChart,
        TimeStatisticsChart,
        TimeHistogramChart,
        StepProfileChart,
        LeftProfileChart,
        RightProfileChart,
        PowerTrades,
        Vwap,
        VipAnalysis,

        TimeStatistic = TimeStatisticsChart,
        TimeHistogram = TimeHistogramChart,
        StepProfile = StepProfileChart,
        LeftProfile = LeftProfileChart,
        RightProfile = RightProfileChart,
    }
}
