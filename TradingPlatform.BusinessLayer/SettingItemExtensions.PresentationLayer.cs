namespace TradingPlatform.BusinessLayer;

public static partial class SettingItemExtensions
{
    /// <summary>The value of the setting of that name as T (the type's default where there is none).</summary>
    public static T GetValue<T>(this IList<SettingItem> items, string name) => items.TryGetValue(name, out T value) ? value : default;

    /// <summary>As GetValue, over any sequence of settings (a relation's parents).</summary>
    public static T GetValue<T>(this IEnumerable<SettingItem> items, string name) => items.TryGetValue(name, out T value) ? value : default;

    /// <summary>The settings with those of every inner group after their group, depth first.</summary>
    public static IEnumerable<SettingItem> ExpandGroups(this IEnumerable<SettingItem> items)
    {
        foreach (var item in items ?? Enumerable.Empty<SettingItem>())
        {
            if (item == null)
                continue;
            yield return item;
            if (item is SettingItemGroup { Value: IEnumerable<SettingItem> inner })
                foreach (var innerItem in inner.ExpandGroups())
                    yield return innerItem;
        }
    }

    /// <summary>Takes the values of the other list's settings into the settings of equal name here; adds those this list lacks.</summary>
    public static void MergeWith(this IList<SettingItem> items, IList<SettingItem> other)
    {
        if (items == null || other == null)
            return;
        foreach (var item in other)
        {
            if (item == null)
                continue;
            var own = items.FirstOrDefault(i => i?.Name == item.Name);
            if (own == null)
                items.Add(item);
            else if (own is SettingItemGroup { Value: IList<SettingItem> ownInner } && item.Value is IList<SettingItem> otherInner)
                ownInner.MergeWith(otherInner);
            else
                own.Value = item.Value;
        }
    }
}

public static partial class SettingItemExtensions
{
    /// <summary>Writes the values of the other list's settings into the settings of the same names here (others are left).</summary>
    public static void UpdateValues(this IList<SettingItem> items, IList<SettingItem> values)
    {
        if (items == null || values == null)
            return;
        foreach (var value in values)
        {
            if (value == null)
                continue;
            var item = items.GetItemByName(value.Name);
            if (item != null && !ReferenceEquals(item, value))
                item.Value = value.Value;
        }
    }
}
