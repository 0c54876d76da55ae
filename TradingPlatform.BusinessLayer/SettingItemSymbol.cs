using ProtoBuf;

namespace TradingPlatform.BusinessLayer;

/// <summary>A symbol chosen as a setting. On the wire it travels as the symbol's id; the live symbol is looked up again.</summary>
[ProtoContract]
public partial class SettingItemSymbol : SettingItem
{
    private Symbol value;

    [ProtoMember(1)]
    public string SymbolId { get; set; }

    public override object Value
    {
        get => this.value;
        set
        {
            var old = this.value;
            this.value = value as Symbol;
            this.SymbolId = this.value?.Id ?? value as string;
            this.OnValueChanged(old, this.value);
        }
    }

    public SettingItemSymbol()
    { }

    public SettingItemSymbol(string name, Symbol value = null, int sortIndex = 0)
        : base(name, sortIndex)
    {
        this.value = value;
        this.SymbolId = value?.Id;
    }
}
