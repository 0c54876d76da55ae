namespace TradingPlatform.BusinessLayer;

/// <summary>A setting holding a text alignment (a table column's header or cell alignment).</summary>
public class SettingItemAlignment : SettingItem
{
    public SettingItemAlignment()
    { }

    public SettingItemAlignment(string name, NativeAlignment value, int sortIndex = 0)
        : base(name, sortIndex)
    {
        this.Value = value;
    }
}
