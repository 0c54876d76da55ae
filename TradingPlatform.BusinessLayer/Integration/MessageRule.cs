using ProtoBuf;

namespace TradingPlatform.BusinessLayer.Integration;

/// <summary>A trading rule a vendor sets (what is allowed on a connection or account), by name and value.</summary>
[ProtoContract]
public partial class MessageRule : Message
{
    [ProtoMember(1)]
    public string Name { get; set; }
    [ProtoMember(2)]
    public string Value { get; set; }
    [ProtoMember(3)]
    public string AccountId { get; set; }
}
