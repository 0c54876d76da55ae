using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.BusinessLayer.Utils.Storage;

namespace TradingPlatform.BusinessLayer.VolumeAnalysis.Storage;

/// <summary>A local cache of volume analysis by description and time range.</summary>
public interface IVolumeAnalysisLocalStorage : ILocalStorage
{
    void Save(VolumeAnalysisInterval volumeAnalysisInterval);
    VolumeAnalysisInterval Load(VolumeAnalysisDescription description, Interval<DateTime> interval);
    void Delete(VolumeAnalysisDescription description, Interval<DateTime> interval);
    VolumeAnalysisStorageInfo GetInfo(VolumeAnalysisDescription description);
}
