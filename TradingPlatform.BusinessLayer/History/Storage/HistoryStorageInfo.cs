using TradingPlatform.BusinessLayer.Utils;

namespace TradingPlatform.BusinessLayer.History.Storage;

/// <summary>What a history local storage holds for a description: the time ranges stored and the number of items.</summary>
public class HistoryStorageInfo
{
    public List<Interval<DateTime>> StoredIntervals { get; set; }
    public long ItemsCount { get; set; }
}
