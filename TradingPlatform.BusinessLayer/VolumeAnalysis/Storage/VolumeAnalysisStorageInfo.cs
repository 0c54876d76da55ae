using TradingPlatform.BusinessLayer.Utils;

namespace TradingPlatform.BusinessLayer.VolumeAnalysis.Storage;

/// <summary>What a volume-analysis local storage holds for a description: the time ranges stored.</summary>
public class VolumeAnalysisStorageInfo
{
    public List<Interval<DateTime>> StoredIntervals { get; set; }
}
