namespace TradingPlatform.BusinessLayer;

/// <summary>The volume analysis of one bar: its totals and, where asked for, the figures of each price level.</summary>
public partial class VolumeAnalysisData
{
    /// <summary>The bar's opening time.</summary>
    public DateTime TimeLeft { get; set; }

    public VolumeAnalysisItem Total { get; set; }

    /// <summary>The figures by price; null where price levels were not calculated.</summary>
    public Dictionary<double, VolumeAnalysisItem> PriceLevels { get; set; }
}
