using ProtoBuf;

namespace TradingPlatform.BusinessLayer;

[ProtoContract]
public partial class SettingItemBoolean : SettingItem
{
    [ProtoMember(1)]
    private bool value;

    public override object Value
    {
        get => this.value;
        set
        {
            var old = this.value;
            this.value = Convert.ToBoolean(value, System.Globalization.CultureInfo.InvariantCulture);
            this.OnValueChanged(old, this.value);
        }
    }

    public SettingItemBoolean()
    { }

    public SettingItemBoolean(string name, bool @checked = default, int sortIndex = 0)
        : base(name, sortIndex)
    {
        this.value = @checked;
    }
}
