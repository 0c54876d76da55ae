namespace TradingPlatform.BusinessLayer;

public static partial class SettingItemExtensions
{
    /// <summary>Sets the value of the setting of that name, where there is one.</summary>
    public static void UpdateItemValue(this IList<SettingItem> items, string name, object value)
    {
        var item = items?.GetItemByName(name);
        if (item != null)
            item.Value = value;
    }

    /// <summary>
    /// Writes the values into the settings of the same names. Not shared: they are set as the model's own values
    /// (SettingItemValueChangingReason.FromModel), so an order entry doesn't take them for the user's change and pass
    /// them on to its linked panels again; shared: as the user's.
    /// </summary>
    public static void UpdateValues(this IList<SettingItem> items, IList<SettingItem> values, bool share)
    {
        if (items == null || values == null)
            return;
        var reason = share ? SettingItemValueChangingReason.UserInput : SettingItemValueChangingReason.FromModel;
        foreach (var value in values)
        {
            if (value == null)
                continue;
            var item = items.GetItemByName(value.Name);
            if (item != null && !ReferenceEquals(item, value))
                item.SetValueWithReason(value.Value, reason);
        }
    }

    /// <summary>Writes the values into the settings of the same names but the named ones.</summary>
    public static void UpdateValues(this IList<SettingItem> items, IList<SettingItem> values, params string[] exceptNames)
        => items.UpdateValues(values?.Where(v => v != null && !exceptNames.Contains(v.Name)).ToList());

    /// <summary>The value of the setting of that name as T (any sequence of settings).</summary>
    public static bool TryGetValue<T>(this IEnumerable<SettingItem> items, string name, out T value)
    {
        value = default;
        var item = items?.GetItemByName(name);
        return item != null && ConvertValue(item.Value, out value);
    }
}
