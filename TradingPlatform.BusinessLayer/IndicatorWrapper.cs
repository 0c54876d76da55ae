namespace TradingPlatform.BusinessLayer;

/// <summary>An indicator as its history runs it: its calculation status and progress, and the history's calls to it.</summary>
public sealed class IndicatorWrapper
{
    public Indicator Indicator { get; }
    public HistoricalData HistoricalData { get; }

    internal IndicatorWrapper(Indicator indicator, HistoricalData historicalData)
    {
        this.Indicator = indicator;
        this.HistoricalData = historicalData;
    }

    /// <summary>Unknown until the indicator is on this history; Calculating while it has fewer bars than the history.</summary>
    public IndicatorStatus Status
    {
        get
        {
            if (this.Indicator.HistoricalData != this.HistoricalData)
                return IndicatorStatus.Unknown;
            return this.Indicator.Count < this.HistoricalData.Count ? IndicatorStatus.Calculating : IndicatorStatus.Calculated;
        }
    }

    /// <summary>The share of the history's bars calculated, in percent (0..100).</summary>
    public int CalculatingProgress
    {
        get
        {
            int total = this.HistoricalData.Count;
            return total <= 0 ? 100 : (int)Math.Min(100, this.Indicator.Count * 100L / total);
        }
    }

    /// <summary>Tells a volume analysis indicator that the history's volume analysis is calculated.</summary>
    public void CallVolumeAnalysisLoaded() => (this.Indicator as IVolumeAnalysisIndicator)?.VolumeAnalysisData_Loaded();
}
