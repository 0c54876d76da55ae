using ProtoBuf;

namespace TradingPlatform.BusinessLayer;

[ProtoContract]
public partial class SettingItemDateTime : SettingItem
{
    [ProtoMember(1)]
    private DateTime value;

    public override object Value
    {
        get => this.value;
        set
        {
            var old = this.value;
            this.value = (DateTime)value;
            this.OnValueChanged(old, this.value);
        }
    }

    public SettingItemDateTime()
    { }

    public SettingItemDateTime(string name, DateTime value = default, int sortIndex = 0)
        : base(name, sortIndex)
    {
        this.value = value;
    }
}
