using ProtoBuf;

namespace TradingPlatform.BusinessLayer;

/// <summary>One choice of a selector: the text shown and the value it stands for. Two items are equal when their values are.</summary>
[ProtoContract]
public partial class SelectItem
{
    [ProtoMember(1)]
    public string Text { get; set; }

    public object Value { get; set; }

    // The value's wire form: one member a value type, so it comes back as the type it was.
    [ProtoMember(2)]
    private string StringValue { get => this.Value as string; set { if (value != null) this.Value = value; } }
    [ProtoMember(3)]
    private int? IntValue { get => this.Value is int i ? i : null; set { if (value != null) this.Value = value.Value; } }
    [ProtoMember(4)]
    private double? DoubleValue { get => this.Value is double d ? d : null; set { if (value != null) this.Value = value.Value; } }
    [ProtoMember(5)]
    private bool? BoolValue { get => this.Value is bool b ? b : null; set { if (value != null) this.Value = value.Value; } }
    [ProtoMember(6)]
    private long? LongValue { get => this.Value is long l ? l : null; set { if (value != null) this.Value = value.Value; } }

    public SelectItem()
    { }

    public SelectItem(string text, object value = null)
    {
        this.Text = text;
        this.Value = value ?? text;
    }

    public override bool Equals(object obj) => obj is SelectItem other && Equals(this.Value, other.Value);
    public override int GetHashCode() => this.Value?.GetHashCode() ?? 0;
    public override string ToString() => this.Text;
}
