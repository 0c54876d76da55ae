using TradingPlatform.BusinessLayer.Utils;

namespace TradingPlatform.BusinessLayer.History.Storage;

public sealed partial class HistoryStorage
{
    /// <summary>What the storage holds for the description (its stored ranges, its item count).</summary>
    public HistoryStorageInfo GetInfo(HistoryDescription description, HistoryStorageInfoScope scope = HistoryStorageInfoScope.All)
    {
        lock (this.sync)
            return this.localStorage.GetInfo(description, scope);
    }

    /// <summary>Every symbol and aggregation the storage holds history of.</summary>
    public List<HistoryDescription> GetAllAvailableHistoryDescriptions()
    {
        lock (this.sync)
            return this.localStorage.GetAllAvailableHistoryDescriptions() ?? new List<HistoryDescription>();
    }

    /// <summary>Removes the items (and the stored range) of the description within the interval.</summary>
    public void Delete(HistoryDescription description, Interval<DateTime> interval)
    {
        lock (this.sync)
            this.localStorage.Delete(description, interval);
    }
}
