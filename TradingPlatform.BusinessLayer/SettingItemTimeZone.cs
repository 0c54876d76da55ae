using ProtoBuf;

namespace TradingPlatform.BusinessLayer;

[ProtoContract]
public partial class SettingItemTimeZone : SettingItem
{
    [ProtoMember(1)]
    private TimeZone value;

    public override object Value
    {
        get => this.value;
        set
        {
            var old = this.value;
            this.value = (TimeZone)value;
            this.OnValueChanged(old, this.value);
        }
    }

    public SettingItemTimeZone()
    { }

    public SettingItemTimeZone(string name, TimeZone value, int sortIndex = 0)
        : base(name, sortIndex)
    {
        this.value = value;
    }
}
