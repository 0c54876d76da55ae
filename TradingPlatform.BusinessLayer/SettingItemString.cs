using ProtoBuf;

namespace TradingPlatform.BusinessLayer;

[ProtoContract]
public partial class SettingItemString : SettingItem
{
    [ProtoMember(1)]
    private string value;

    public override object Value
    {
        get => this.value;
        set
        {
            var old = this.value;
            this.value = value?.ToString();
            this.OnValueChanged(old, this.value);
        }
    }

    public SettingItemString()
    { }

    public SettingItemString(string name, string value = default, int sortIndex = 0)
        : base(name, sortIndex)
    {
        this.value = value;
    }
}
