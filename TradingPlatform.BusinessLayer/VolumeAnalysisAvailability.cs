namespace TradingPlatform.BusinessLayer;

/// <summary>When a vendor serves volume analysis.</summary>
public enum VolumeAnalysisAvailability
{
    None,
    Always,
    // the vendor serves it for its own periods (035's Welteno)
    Custom,
}
