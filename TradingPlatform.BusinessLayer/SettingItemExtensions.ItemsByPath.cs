namespace TradingPlatform.BusinessLayer;

public static partial class SettingItemExtensions
{
    /// <summary>The items inside the group reached by names (group, inner group...); null where the path breaks or ends on a plain item.</summary>
    public static IList<SettingItem> GetItemsByPath(this IEnumerable<SettingItem> items, params string[] path)
        => (items.GetItemByPath(path)?.Value as IEnumerable<SettingItem>)?.ToList();
}
