namespace TradingPlatform.BusinessLayer;

public partial class VolumeAnalysisByPeriodRequestParameters
{
    /// <summary>The period of the bars whose volume analysis is asked for.</summary>
    public Period Period { get; set; }
    public DateTime FromTime { get; set; }
    public DateTime ToTime { get; set; }
    public bool ForceReload { get; set; }

    /// <summary>Whether the volumes by price level are calculated too (not only each bar's totals).</summary>
    public bool CalculatePriceLevels { get; set; }
}
