namespace TradingPlatform.BusinessLayer;

public static partial class SettingItemExtensions
{
    /// <summary>The value of the setting of that name as T, or the given default where there is none.</summary>
    public static T GetValueOrDefault<T>(this IList<SettingItem> items, T defaultValue, string name)
    {
        var item = items.GetItemByName(name);
        return item != null && ConvertValue<T>(item.Value, out var result) ? result : defaultValue;
    }

    /// <summary>
    /// As GetValueOrDefault, but only while the setting is visible: its relation is applied to the list first, so a
    /// setting hidden by its parents keeps the default.
    /// </summary>
    public static T GetVisibleValueOrDefault<T>(this IList<SettingItem> items, T defaultValue, string name)
    {
        var item = items.GetItemByName(name);
        if (item == null)
            return defaultValue;

        if (item.Relation != null)
        {
            item.Visible = true;
            item.Relation.Apply(item, items, true);
        }

        return item.Visible && ConvertValue<T>(item.Value, out var result) ? result : defaultValue;
    }

    /// <summary>The value of the setting of that name as T; false where there is none or it is of another kind.</summary>
    public static bool TryGetValue<T>(this IList<SettingItem> items, string name, out T value)
    {
        value = default;
        var item = items.GetItemByName(name);
        return item != null && ConvertValue(item.Value, out value);
    }

    /// <summary>Converts a setting's value to T: a SelectItem gives its value; numbers convert, enums from their numbers.</summary>
    internal static bool ConvertValue<T>(object value, out T result)
    {
        result = default;
        if (value is T direct)
        {
            result = direct;
            return true;
        }

        if (value is SelectItem selectItem)
            value = selectItem.Value;

        if (value is T selected)
        {
            result = selected;
            return true;
        }

        if (value == null)
            return false;

        var type = Nullable.GetUnderlyingType(typeof(T)) ?? typeof(T);
        try
        {
            if (type.IsEnum)
            {
                result = (T)(value is string text ? Enum.Parse(type, text) : Enum.ToObject(type, Convert.ToInt64(value, System.Globalization.CultureInfo.InvariantCulture)));
                return true;
            }

            if (value is IConvertible && typeof(IConvertible).IsAssignableFrom(type))
            {
                result = (T)Convert.ChangeType(value, type, System.Globalization.CultureInfo.InvariantCulture);
                return true;
            }
        }
        catch (Exception ex) when (ex is InvalidCastException or FormatException or OverflowException or ArgumentException)
        {
        }

        return false;
    }
}
