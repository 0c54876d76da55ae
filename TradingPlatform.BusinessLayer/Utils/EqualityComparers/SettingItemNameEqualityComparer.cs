namespace TradingPlatform.BusinessLayer.Utils.EqualityComparers;

/// <summary>Settings are equal when their names are (046's order entry keeps a request's values for an order type's settings).</summary>
public class SettingItemNameEqualityComparer : IEqualityComparer<SettingItem>
{
    public bool Equals(SettingItem x, SettingItem y) => ReferenceEquals(x, y) || (x != null && y != null && x.Name == y.Name);

    public int GetHashCode(SettingItem obj) => obj?.Name?.GetHashCode() ?? 0;
}
