using ProtoBuf;

namespace TradingPlatform.BusinessLayer.Integration;

/// <summary>A notice for the user (an order filled, a request refused...).</summary>
[ProtoContract]
public partial class MessageDealTicket : Message
{
    [ProtoMember(1)]
    public string Header { get; set; }
    [ProtoMember(2)]
    public string Text { get; set; }
    [ProtoMember(3)]
    public DateTime Time { get; set; }
    [ProtoMember(4)]
    public string SymbolId { get; set; }
    [ProtoMember(5)]
    public string AccountId { get; set; }
}
