namespace TradingPlatform.BusinessLayer;

/// <summary>Bars of a fixed traded volume each.</summary>
public partial class HistoryAggregationVolume : HistoryAggregation
{
    /// <summary>How much volume makes one bar.</summary>
    public int VolumeValue { get; }

    public HistoryAggregationVolume(int volumeValue, HistoryType historyType = HistoryType.Last)
        : base(historyType)
    {
        this.VolumeValue = volumeValue;
    }
}
