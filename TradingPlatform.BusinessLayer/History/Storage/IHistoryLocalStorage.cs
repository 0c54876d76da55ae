using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.BusinessLayer.Utils.Storage;

namespace TradingPlatform.BusinessLayer.History.Storage;

/// <summary>A local cache of history items by description and time range.</summary>
public interface IHistoryLocalStorage : ILocalStorage
{
    void Save(HistoryInterval historyInterval);
    HistoryInterval Load(HistoryDescription description, Interval<DateTime> interval);
    void Delete(HistoryDescription description, Interval<DateTime> interval);
    HistoryStorageInfo GetInfo(HistoryDescription description, HistoryStorageInfoScope scope);
    List<HistoryDescription> GetAllAvailableHistoryDescriptions();

    /// <summary>Compacts the storage file.</summary>
    void Vacuum();
}
