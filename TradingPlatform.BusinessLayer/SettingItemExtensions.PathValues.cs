namespace TradingPlatform.BusinessLayer;

public static partial class SettingItemExtensions
{
    /// <summary>
    /// The value of the setting reached by the path (group names, then the item's name) as T: a password setting
    /// gives its password text. The default of T where the path breaks or the value is of another kind.
    /// </summary>
    public static T GetValue<T>(this IList<SettingItem> items, string[] path)
    {
        var value = items.GetItemByPath(path)?.Value;
        if (value is PasswordHolder holder && typeof(T) == typeof(string))
            return (T)(object)holder.Password;
        return ConvertValue<T>(value, out var result) ? result : default;
    }

    /// <summary>The same by path over any sequence of settings (a relation's parent items).</summary>
    public static T GetValue<T>(this IEnumerable<SettingItem> items, string[] path) => items.ToList().GetValue<T>(path);
}
