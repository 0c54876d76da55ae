namespace TradingPlatform.BusinessLayer;

public partial class HistoryMetadata
{
    /// <summary>The periods of the bars-with-statistics histories the vendor serves.</summary>
    public Period[] AllowedPeriodsHistoryAggregationTimeStatistics { get; set; } = Array.Empty<Period>();
    public BasePeriod[] AllowedBasePeriodsHistoryAggregationTimeStatistics { get; set; } = Array.Empty<BasePeriod>();

    /// <summary>How much minute (and longer) history one request of the vendor covers.</summary>
    public TimeSpan DownloadingStep_Minute { get; set; }

    /// <summary>How much daily (and longer) history one request of the vendor covers.</summary>
    public TimeSpan DownloadingStep_Day { get; set; }

    /// <summary>How much second history one request of the vendor covers (035's ProjectX).</summary>
    public TimeSpan DownloadingStep_Second { get; set; }
}
