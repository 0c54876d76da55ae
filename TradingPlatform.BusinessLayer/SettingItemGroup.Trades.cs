namespace TradingPlatform.BusinessLayer;

public partial class SettingItemGroup
{
    /// <summary>A group of that name holding the items (the account overview panel names the name "group").</summary>
    public SettingItemGroup(string group, IList<SettingItem> items)
        : this(group, items, 0)
    { }
}
