namespace TradingPlatform.BusinessLayer;

public partial class SettingItemSelectorLocalized
{
    /// <summary>A selector whose chosen item is the one of the given value.</summary>
    public SettingItemSelectorLocalized(string name, object value, List<SelectItem> items, int sortIndex = 0)
        : this(name, value as SelectItem ?? items?.FirstOrDefault(i => Equals(i.Value, value)), items, sortIndex)
    { }
}
