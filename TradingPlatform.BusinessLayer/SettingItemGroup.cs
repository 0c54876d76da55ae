using ProtoBuf;

namespace TradingPlatform.BusinessLayer;

/// <summary>A named group of settings; its value is the list of the inner settings.</summary>
[ProtoContract]
public partial class SettingItemGroup : SettingItem
{
    [ProtoMember(1)]
    private List<SettingItem> value = new();

    public override object Value
    {
        get => this.value;
        set
        {
            var old = this.value;
            this.value = value as List<SettingItem> ?? (value as IEnumerable<SettingItem>)?.ToList() ?? new List<SettingItem>();
            this.OwnItems();
            this.OnValueChanged(old, this.value);
        }
    }

    public SettingItemGroup()
    { }

    public SettingItemGroup(string name, IList<SettingItem> items, int sortIndex = 0)
        : base(name, sortIndex)
    {
        this.value = items?.ToList() ?? new List<SettingItem>();
        this.OwnItems();
    }
}
