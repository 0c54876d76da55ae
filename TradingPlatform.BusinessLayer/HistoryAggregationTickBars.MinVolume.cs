namespace TradingPlatform.BusinessLayer;

public partial class HistoryAggregationTickBars
{
    /// <summary>Whether this aggregation offers the minimum-volume filter (ticks below <see cref="MinVolume"/> are skipped).</summary>
    public bool AllowMinVolumeFilter { get; set; }

    /// <summary>Ticks of less volume than this take no part in the bars (0: all ticks count).</summary>
    public double MinVolume { get; set; }
}
