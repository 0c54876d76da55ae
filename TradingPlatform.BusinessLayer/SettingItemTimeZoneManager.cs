namespace TradingPlatform.BusinessLayer;

/// <summary>The user's favourite time zones: a group of <see cref="SettingItemTimeZone"/> items.</summary>
public class SettingItemTimeZoneManager : SettingItemGroup
{
    public SettingItemTimeZoneManager()
    { }

    public SettingItemTimeZoneManager(string name, IList<SettingItem> timeZones, int sortIndex = 0)
        : base(name, timeZones, sortIndex)
    { }

    /// <summary>The time zones the group holds, in its order.</summary>
    public List<TimeZone> FavoriteTimeZones =>
        ((Value as IEnumerable<SettingItem>) ?? Enumerable.Empty<SettingItem>())
            .Select(item => item.Value as TimeZone)
            .Where(timeZone => timeZone != null)
            .ToList();
}
