namespace TradingPlatform.BusinessLayer;

/// <summary>How a history's volume analysis is calculated.</summary>
public partial class VolumeAnalysisCalculationParameters
{
    /// <summary>Whether the volumes by price level are calculated too (not only each item's totals).</summary>
    public bool CalculatePriceLevels { get; set; }

    /// <summary>Whether the trades it is calculated from are loaded anew (not from a cache).</summary>
    public bool ForceReload { get; set; }
}
