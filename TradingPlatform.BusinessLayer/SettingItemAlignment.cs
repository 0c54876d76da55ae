namespace TradingPlatform.BusinessLayer;

/// <summary>A setting holding a text alignment (a table column's header or cell alignment).</summary>
/// <summary>A text alignment setting; its value is a <see cref="NativeAlignment"/>.</summary>
public class SettingItemAlignment : SettingItem
{
    public SettingItemAlignment()
    { }

    public SettingItemAlignment(string name, NativeAlignment value, int sortIndex = 0)
        : base(name, sortIndex)
    {
        this.Value = value;
    }
        : base(name, value, sortIndex)
    { }

    public override SettingItemType Type => SettingItemType.Alignment;
}
