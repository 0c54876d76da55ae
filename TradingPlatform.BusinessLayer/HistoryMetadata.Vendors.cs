namespace TradingPlatform.BusinessLayer;

public partial class HistoryMetadata
{
    /// <summary>The base periods (minute, hour, day...) of the time histories the vendor serves.</summary>
    public BasePeriod[] AllowedBasePeriodsHistoryAggregationTime { get; set; } = Array.Empty<BasePeriod>();

    /// <summary>How much tick history one request of the vendor covers.</summary>
    public TimeSpan DownloadingStep_Tick { get; set; }
}
