namespace TradingPlatform.BusinessLayer.Integration;

public partial class MessageSymbol
{
    /// <summary>Volume-analysis metadata of this symbol (a replay's snapshot carries the real symbol's).</summary>
    public VolumeAnalysisMetadata VolumeAnalysisMetadata { get; set; }
}
