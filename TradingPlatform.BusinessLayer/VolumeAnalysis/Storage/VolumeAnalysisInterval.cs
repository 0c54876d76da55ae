using TradingPlatform.BusinessLayer.Utils;

namespace TradingPlatform.BusinessLayer.VolumeAnalysis.Storage;

/// <summary>The volume analysis of one description over a time range, as saved to or loaded from a local storage.</summary>
public class VolumeAnalysisInterval
{
    public VolumeAnalysisDescription Description { get; set; }
    public Interval<DateTime> Interval { get; set; }
    public List<VolumeAnalysisData> VolumeAnalysis { get; set; }
}
