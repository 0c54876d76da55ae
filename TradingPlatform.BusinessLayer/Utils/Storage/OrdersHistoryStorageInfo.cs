namespace TradingPlatform.BusinessLayer.Utils.Storage;

/// <summary>What an orders-history local storage holds: the time ranges stored.</summary>
public class OrdersHistoryStorageInfo
{
    public List<Interval<DateTime>> StoredIntervals { get; set; }
}
