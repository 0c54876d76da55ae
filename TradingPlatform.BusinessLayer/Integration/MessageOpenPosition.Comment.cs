using ProtoBuf;

namespace TradingPlatform.BusinessLayer.Integration;

public partial class MessageOpenPosition
{
    /// <summary>The text the opening order carried.</summary>
    [ProtoMember(10)]
    public string Comment { get; set; }
}
