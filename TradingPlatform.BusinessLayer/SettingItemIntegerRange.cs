namespace TradingPlatform.BusinessLayer;

/// <summary>A setting whose value is a range of integers (from, to, on/off); its editor steps by Increment from Minimum.</summary>
public class SettingItemIntegerRange : SettingItem
{
    public int Minimum { get; set; } = int.MinValue;
    public int Maximum { get; set; } = int.MaxValue;
    public int Increment { get; set; } = 1;

    public SettingItemIntegerRange()
    { }

    public SettingItemIntegerRange(string name, NumberRange<int> value, int sortIndex = 0)
        : base(name, value, sortIndex)
    { }

    public override SettingItemType Type => SettingItemType.Custom;

    protected override bool IsValueTypeValid(object value) => value is null or NumberRange<int>;
}
