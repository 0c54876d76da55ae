using ProtoBuf;

namespace TradingPlatform.BusinessLayer.Integration;

/// <summary>An order that left the book (filled or cancelled).</summary>
[ProtoContract]
public partial class MessageCloseOrder : Message
{
    [ProtoMember(1)]
    public string OrderId { get; set; }
}
