namespace TradingPlatform.BusinessLayer;

/// <summary>What history a vendor serves: the aggregations (by type name), their periods and price streams.</summary>
public partial class HistoryMetadata
{
    public string[] AllowedAggregations { get; set; } = Array.Empty<string>();
    public Period[] AllowedPeriodsHistoryAggregationTime { get; set; } = Array.Empty<Period>();
    public HistoryType[] AllowedHistoryTypesHistoryAggregationTime { get; set; } = Array.Empty<HistoryType>();
    public HistoryType[] AllowedHistoryTypesHistoryAggregationTick { get; set; } = Array.Empty<HistoryType>();

    /// <summary>Longest span loaded by one request (zero where the vendor sets none).</summary>
    public TimeSpan DownloadingStep { get; set; }

    public bool BuildUncompletedBars { get; set; } = true;
}
