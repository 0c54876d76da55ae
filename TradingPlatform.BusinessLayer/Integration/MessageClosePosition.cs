using ProtoBuf;

namespace TradingPlatform.BusinessLayer.Integration;

/// <summary>A position that is closed.</summary>
[ProtoContract]
public partial class MessageClosePosition : Message
{
    [ProtoMember(1)]
    public string PositionId { get; set; }
}
