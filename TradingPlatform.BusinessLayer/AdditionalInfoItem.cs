namespace TradingPlatform.BusinessLayer;

/// <summary>One extra fact of an instrument, account or asset: an id, a caption key, a value and how to compare it.</summary>
public partial class AdditionalInfoItem
{
    public string Id { get; set; }
    public string GroupInfo { get; set; }
    public string NameKey { get; set; }
    public string ToolTipKey { get; set; }
    public ComparingType DataType { get; set; }
    public object Value { get; set; }
    public int SortIndex { get; set; }
    public bool Hidden { get; set; }

    public override string ToString() => $"{this.Id}: {this.Value}";
}
