namespace TradingPlatform.BusinessLayer;

/// <summary>A block of check boxes shown as one setting (its value is the list of boolean settings, each with its own
/// caption); 007's SettingItemBooleanLocalizedViewController edits it.</summary>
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
