namespace TradingPlatform.BusinessLayer;

/// <summary>A list of boolean settings shown as one group of check boxes (each item its own box).</summary>
public class SettingItemBooleanLocalized : SettingItemGroup
{
    public SettingItemBooleanLocalized()
    { }

    public SettingItemBooleanLocalized(string name, IList<SettingItem> items, int sortIndex = 0)
        : base(name, items, sortIndex)
    { }

    public override SettingItemType Type => SettingItemType.LocalBoolean;
}
