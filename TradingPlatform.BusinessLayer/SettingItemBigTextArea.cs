namespace TradingPlatform.BusinessLayer;

/// <summary>A text setting edited in a multi-line box.</summary>
public class SettingItemBigTextArea : SettingItem
{
    public SettingItemBigTextArea()
    { }

    public SettingItemBigTextArea(string name, string value, int sortIndex = 0)
        : base(name, value, sortIndex)
    { }

    public override SettingItemType Type => SettingItemType.String;

    protected override bool IsValueTypeValid(object value) => value is null or string;
}
