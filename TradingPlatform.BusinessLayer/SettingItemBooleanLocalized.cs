namespace TradingPlatform.BusinessLayer;

/// <summary>A block of check boxes shown as one setting (its value is the list of boolean settings, each with its own
/// caption); 007's SettingItemBooleanLocalizedViewController edits it.</summary>
public class SettingItemBooleanLocalized : SettingItemGroup
{
    public SettingItemBooleanLocalized()
    { }

    public SettingItemBooleanLocalized(string name, IList<SettingItem> items, int sortIndex = 0)
        : base(name, items, sortIndex)
    { }

    public override SettingItemType Type => SettingItemType.LocalBoolean;
}
