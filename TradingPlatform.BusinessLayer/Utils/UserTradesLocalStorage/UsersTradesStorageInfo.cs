namespace TradingPlatform.BusinessLayer.Utils.UserTradesLocalStorage;

/// <summary>What a user-trades local storage holds: the time ranges stored.</summary>
public class UsersTradesStorageInfo
{
    public List<Interval<DateTime>> StoredIntervals { get; set; }
}
