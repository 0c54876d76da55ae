namespace TradingPlatform.BusinessLayer;

public static partial class SettingItemExtensions
{
    /// <summary>Puts the named items (a settings tab each) under that visual group.</summary>
    public static void ApplyVisualGroup(this IList<SettingItem> items, SettingItemVisualGroup visualGroup, params string[] names)
    {
        if (items == null || names == null)
            return;

        foreach (var item in items)
        {
            if (item != null && names.Contains(item.Name))
                item.VisualGroup = visualGroup;
        }
    }
}
