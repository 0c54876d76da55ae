using ProtoBuf;

namespace TradingPlatform.BusinessLayer.Integration;

/// <summary>A balance change of an account that is no trade (deposit, withdrawal, fee, funding...).</summary>
[ProtoContract]
public partial class MessageAccountOperation : Message
{
    [ProtoMember(1)]
    public string Id { get; set; }
    [ProtoMember(2)]
    public string AccountId { get; set; }
    [ProtoMember(3)]
    public string AssetId { get; set; }
    [ProtoMember(4)]
    public double Amount { get; set; }
    [ProtoMember(5)]
    public DateTime Time { get; set; }
    [ProtoMember(6)]
    public string Comment { get; set; }
}
