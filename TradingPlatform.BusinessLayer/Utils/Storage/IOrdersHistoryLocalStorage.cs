namespace TradingPlatform.BusinessLayer.Utils.Storage;

/// <summary>A local cache of the orders history by time range.</summary>
public interface IOrdersHistoryLocalStorage : ILocalStorage
{
    OrdersHistoryInterval Load(Interval<DateTime> interval);
    void Save(OrdersHistoryInterval interval);
    void Delete(Interval<DateTime> interval);
    OrdersHistoryStorageInfo GetInfo();
}
