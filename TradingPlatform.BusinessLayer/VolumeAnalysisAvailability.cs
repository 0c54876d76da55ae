namespace TradingPlatform.BusinessLayer;

/// <summary>When a vendor serves volume analysis.</summary>
public enum VolumeAnalysisAvailability
{
    None,
    Always,
}
