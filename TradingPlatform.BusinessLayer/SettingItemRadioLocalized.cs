namespace TradingPlatform.BusinessLayer;

/// <summary>A choice of one item shown as radio buttons.</summary>
public partial class SettingItemRadioLocalized : SettingItemSelectorLocalized
{
    public SettingItemRadioLocalized()
    { }

    public SettingItemRadioLocalized(string name, SelectItem value, List<SelectItem> items, int sortIndex = 0)
        : base(name, value, items, sortIndex)
    { }

    public override SettingItemType Type => SettingItemType.Radio;
}
