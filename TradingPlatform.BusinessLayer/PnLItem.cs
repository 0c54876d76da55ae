using ProtoBuf;

namespace TradingPlatform.BusinessLayer;

/// <summary>An amount of one asset.</summary>
[ProtoContract]
public partial class PnLItem
{
    [ProtoMember(1)]
    public string AssetID { get; set; }
    [ProtoMember(2)]
    public double Value { get; set; }

    public override string ToString() => $"{this.Value} {this.AssetID}";
}
