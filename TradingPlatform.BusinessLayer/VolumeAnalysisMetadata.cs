namespace TradingPlatform.BusinessLayer;

/// <summary>What volume analysis a vendor serves (a vendor that serves none gives an empty one).</summary>
public partial class VolumeAnalysisMetadata
{
}
