using ProtoBuf;

namespace TradingPlatform.BusinessLayer.Integration;

/// <summary>A fill of the user's order.</summary>
[ProtoContract]
public partial class MessageTrade : Message
{
    [ProtoMember(1)]
    public string TradeId { get; set; }
    [ProtoMember(2)]
    public string SymbolId { get; set; }
    [ProtoMember(3)]
    public string AccountId { get; set; }
    [ProtoMember(4)]
    public string OrderId { get; set; }
    [ProtoMember(5)]
    public string PositionId { get; set; }
    [ProtoMember(6)]
    public string OrderTypeId { get; set; }
    [ProtoMember(7)]
    public Side Side { get; set; }
    [ProtoMember(8)]
    public double Price { get; set; }
    [ProtoMember(9)]
    public double Quantity { get; set; }
    [ProtoMember(10)]
    public DateTime DateTime { get; set; }
    [ProtoMember(11)]
    public PnLItem GrossPnl { get; set; }
    [ProtoMember(12)]
    public PnLItem Fee { get; set; }
    [ProtoMember(13)]
    public string Comment { get; set; }
}
