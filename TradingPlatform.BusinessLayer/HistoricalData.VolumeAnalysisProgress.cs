namespace TradingPlatform.BusinessLayer;

public partial class HistoricalData
{
    /// <summary>The last volume analysis calculation started on this history (CalculateVolumeProfile), or null.</summary>
    public IVolumeAnalysisCalculationProgress VolumeAnalysisCalculationProgress { get; private set; }
}
