namespace TradingPlatform.BusinessLayer;

public static partial class SettingItemExtensions
{
    /// <summary>The setting reached by names through nested groups (group, inner group..., item); null where the path breaks.</summary>
    public static SettingItem GetItemByPath(this IEnumerable<SettingItem> items, params string[] path)
    {
        if (items == null || path == null || path.Length == 0)
            return null;

        SettingItem current = null;
        var level = items;
        foreach (var name in path)
        {
            current = level?.FirstOrDefault(i => i != null && i.Name == name);
            if (current == null)
                return null;
            level = current.Value as IEnumerable<SettingItem>;
        }
        return current;
    }
}
