using ProtoBuf;

namespace TradingPlatform.BusinessLayer;

[ProtoContract]
public partial class SettingItemDouble : SettingItem
{
    [ProtoMember(1)]
    private double value;

    public override object Value
    {
        get => this.value;
        set
        {
            var old = this.value;
            this.value = Convert.ToDouble(value, System.Globalization.CultureInfo.InvariantCulture);
            this.OnValueChanged(old, this.value);
        }
    }

    public SettingItemDouble()
    { }

    public SettingItemDouble(string name, double value = default, int sortIndex = 0)
        : base(name, sortIndex)
    {
        this.value = value;
    }
}
