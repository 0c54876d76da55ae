using ProtoBuf;

namespace TradingPlatform.BusinessLayer;

[ProtoContract]
public partial class SettingItemInteger : SettingItem
{
    [ProtoMember(1)]
    private int value;

    public override object Value
    {
        get => this.value;
        set
        {
            var old = this.value;
            this.value = Convert.ToInt32(value, System.Globalization.CultureInfo.InvariantCulture);
            this.OnValueChanged(old, this.value);
        }
    }

    public SettingItemInteger()
    { }

    public SettingItemInteger(string name, int value = default, int sortIndex = 0)
        : base(name, sortIndex)
    {
        this.value = value;
    }
}
