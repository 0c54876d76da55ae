namespace TradingPlatform.BusinessLayer;

public partial class VolumeAnalysisMetadata
{
    /// <summary>Whether the vendor's volume analysis builds the bar still in progress (a replay's snapshot turns it off).</summary>
    public bool BuildUncompletedBars { get; set; } = true;
}
