namespace TradingPlatform.BusinessLayer;

public static partial class SettingItemExtensions
{
    /// <summary>
    /// The value of the setting reached by the path (group names, then the item's name) as T, only while the setting
    /// is visible (its relation applied within its group); a password setting gives its password text. The default
    /// where the path breaks, the setting is hidden or its value is of another kind.
    /// </summary>
    public static T GetVisibleValueOrDefault<T>(this IList<SettingItem> items, T defaultValue, params string[] path)
    {
        var item = items.GetItemByPath(path);
        if (item == null)
            return defaultValue;

        if (item.Relation != null)
        {
            var siblings = path.Length > 1 ? items.GetItemByPath(path[..^1])?.Value as IList<SettingItem> : items;
            item.Visible = true;
            item.Relation.Apply(item, siblings ?? items, true);
        }

        if (!item.Visible)
            return defaultValue;
        if (item.Value is PasswordHolder holder && typeof(T) == typeof(string))
            return (T)(object)holder.Password;
        return ConvertValue<T>(item.Value, out var result) ? result : defaultValue;
    }
}
