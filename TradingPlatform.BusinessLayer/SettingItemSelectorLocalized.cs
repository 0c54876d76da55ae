using ProtoBuf;

namespace TradingPlatform.BusinessLayer;

/// <summary>A choice of one item from a list of SelectItems; its value is the chosen SelectItem.</summary>
[ProtoContract]
public partial class SettingItemSelectorLocalized : SettingItem
{
    [ProtoMember(1)]
    private SelectItem value;

    [ProtoMember(2)]
    public List<SelectItem> Items { get; set; } = new();

    public override object Value
    {
        get => this.value;
        set
        {
            var old = this.value;
            this.value = value as SelectItem ?? this.Items.FirstOrDefault(i => Equals(i.Value, value));
            this.OnValueChanged(old, this.value);
        }
    }

    public SettingItemSelectorLocalized()
    { }

    public SettingItemSelectorLocalized(string name, SelectItem value, List<SelectItem> items, int sortIndex = 0)
        : base(name, sortIndex)
    {
        this.Items = items ?? new List<SelectItem>();
        this.value = value;
    }
}
