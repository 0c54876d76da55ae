namespace TradingPlatform.BusinessLayer;

/// <summary>A text alignment setting; its value is a <see cref="NativeAlignment"/>.</summary>
public class SettingItemAlignment : SettingItem
{
    public SettingItemAlignment()
    { }

    public SettingItemAlignment(string name, NativeAlignment value, int sortIndex = 0)
        : base(name, value, sortIndex)
    { }

    public override SettingItemType Type => SettingItemType.Alignment;
}
