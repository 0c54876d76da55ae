namespace TradingPlatform.BusinessLayer;

/// <summary>A whole-number setting edited with a slider between its limits.</summary>
public partial class SettingItemSlider : SettingItem
{
    public int Minimum { get; set; }
    public int Maximum { get; set; } = 100;

    public SettingItemSlider()
    { }

    public SettingItemSlider(string name, int value, int sortIndex = 0)
        : base(name, value, sortIndex)
    { }

    protected override bool IsValueTypeValid(object value) => value is int;
}
