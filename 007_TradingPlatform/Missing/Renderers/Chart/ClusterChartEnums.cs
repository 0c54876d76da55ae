// Small enums of the cluster chart, absent from the repository; members as the callers name them.
namespace TradingPlatform.PresentationLayer.Renderers.Chart;

/// <summary>Why the cluster chart's data source asks its views to update.</summary>
public enum ClusterChartDataSourceUpdateReason
{
    SettingsChanged,
    ItemCreated,
    VolumeAnalysisUpdated,
}

/// <summary>How the cluster chart compares volumes to find an imbalance: each level with the level diagonally below it, or with the same level.</summary>
public enum ImbalanceType
{
    Diagonal,
    Horizontal,
}
