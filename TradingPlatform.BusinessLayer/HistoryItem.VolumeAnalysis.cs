namespace TradingPlatform.BusinessLayer;

public abstract partial class HistoryItem
{
    /// <summary>The item's volume analysis, once HistoricalData.CalculateVolumeProfile has calculated it.</summary>
    public VolumeAnalysisData VolumeAnalysisData { get; set; }
}
