namespace TradingPlatform.BusinessLayer.Settings.Comparers;

/// <summary>Settings are the same when their names are (046's order entry merges the settings of several order types).</summary>
public class SettingItemNameComparer : IEqualityComparer<SettingItem>
{
    public bool Equals(SettingItem x, SettingItem y) => ReferenceEquals(x, y) || (x != null && y != null && x.Name == y.Name);

    public int GetHashCode(SettingItem obj) => obj?.Name?.GetHashCode() ?? 0;
}
