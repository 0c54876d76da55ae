namespace TradingPlatform.BusinessLayer;

public static partial class SettingItemExtensions
{
    /// <summary>
    /// The value of the setting reached by the path (group names, then the item's name) as T, or the given default where
    /// the path breaks or the value is of another kind. A password setting gives its password text.
    /// </summary>
    public static T GetValueOrDefault<T>(this IList<SettingItem> items, T defaultValue, params string[] path)
    {
        var item = items.GetItemByPath(path);
        if (item == null)
            return defaultValue;
        if (item.Value is PasswordHolder holder && typeof(T) == typeof(string))
            return (T)(object)holder.Password;
        return ConvertValue<T>(item.Value, out var result) ? result : defaultValue;
    }

    /// <summary>
    /// The value of the setting of that name as T while the setting is visible (its relation applied to the list);
    /// false where there is none, it is hidden by its parents, or its value is of another kind.
    /// </summary>
    public static bool TryGetVisibleValue<T>(this IList<SettingItem> items, string name, out T value)
    {
        value = default;
        var item = items.GetItemByName(name);
        if (item == null)
            return false;

        if (item.Relation != null)
        {
            item.Visible = true;
            item.Relation.Apply(item, items, true);
        }

        return item.Visible && ConvertValue(item.Value, out value);
    }

    /// <summary>The setting of that name (searching inner groups); false where there is none.</summary>
    public static bool TryGetItemByName(this IList<SettingItem> items, string name, out SettingItem item)
    {
        item = items.GetItemByName(name);
        return item != null;
    }

    /// <summary>The value of the setting of that name inside the named group, as GetValue with that path.</summary>
    public static T GetValue<T>(this IList<SettingItem> items, string groupName, string name) => items.GetValue<T>(new[] { groupName, name });
}
