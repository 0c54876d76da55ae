namespace TradingPlatform.BusinessLayer;

public static partial class SettingItemExtensions
{
    /// <summary>The first setting of that name, searching inner groups too; null where none is.</summary>
    public static SettingItem GetItemByName(this IEnumerable<SettingItem> items, string name)
    {
        if (items == null)
            return null;

        foreach (var item in items)
        {
            if (item == null)
                continue;
            if (item.Name == name)
                return item;
        }

        foreach (var group in items.OfType<SettingItemGroup>())
        {
            var inner = (group.Value as IEnumerable<SettingItem>).GetItemByName(name);
            if (inner != null)
                return inner;
        }

        return null;
    }
}
