using ProtoBuf;

namespace TradingPlatform.BusinessLayer;

/// <summary>
/// A setting that holds any object handed between parts of one process (a request, a stream, a list of parameters).
/// It does not travel between processes: only its name does.
/// </summary>
[ProtoContract]
public partial class SettingItemObject : SettingItem
{
    private object value;

    public override object Value
    {
        get => this.value;
        set
        {
            var old = this.value;
            this.value = value;
            this.OnValueChanged(old, this.value);
        }
    }

    public SettingItemObject()
    { }

    public SettingItemObject(string name, object value, int sortIndex = 0)
        : base(name, sortIndex)
    {
        this.value = value;
    }
}
