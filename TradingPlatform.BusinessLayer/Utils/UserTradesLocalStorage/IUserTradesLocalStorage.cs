using TradingPlatform.BusinessLayer.Utils.Storage;

namespace TradingPlatform.BusinessLayer.Utils.UserTradesLocalStorage;

/// <summary>A local cache of the user's trades by time range.</summary>
public interface IUserTradesLocalStorage : ILocalStorage
{
    UserTradesInterval Load(Interval<DateTime> interval);
    void Save(UserTradesInterval interval);
    void Delete(Interval<DateTime> interval);
    UsersTradesStorageInfo GetInfo();
}
