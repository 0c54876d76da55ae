using ProtoBuf;

namespace TradingPlatform.BusinessLayer.Integration;

/// <summary>A trading rule a vendor sets (what is allowed on a connection or account), by name and value.</summary>
[ProtoContract]
public partial class MessageRule : Message
{
    [ProtoMember(1)]
    public string Name { get; set; }
    /// <summary>The rule's value (a flag, a number or a text); it travels as text.</summary>
    public virtual object Value { get; set; }
    [ProtoMember(2)]
    private string ValueText
    {
        get => this.Value is IFormattable f ? f.ToString(null, System.Globalization.CultureInfo.InvariantCulture) : this.Value?.ToString();
        set => this.Value = value;
    }
    [ProtoMember(3)]
    public string AccountId { get; set; }
}
