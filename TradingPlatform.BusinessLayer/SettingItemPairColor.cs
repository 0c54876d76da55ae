namespace TradingPlatform.BusinessLayer;

/// <summary>A setting whose value is a PairColor.</summary>
public partial class SettingItemPairColor : SettingItem
{
    private PairColor value;

    public override object Value
    {
        get => this.value;
        set
        {
            var old = this.value;
            this.value = value as PairColor ?? this.value;
            this.OnValueChanged(old, this.value);
        }
    }

    public SettingItemPairColor()
    { }

    public SettingItemPairColor(string name, PairColor value, int sortIndex = 0)
        : base(name, sortIndex)
    {
        this.value = value;
    }
}
