using ProtoBuf;

namespace TradingPlatform.BusinessLayer.Integration;

/// <summary>An account of the connection and its balance.</summary>
[ProtoContract]
public partial class MessageAccount : Message
{
    [ProtoMember(1)]
    public string AccountId { get; set; }
    [ProtoMember(2)]
    public string AccountName { get; set; }
    [ProtoMember(3)]
    public string AssetId { get; set; }
    [ProtoMember(4)]
    public double Balance { get; set; }
}
