using ProtoBuf;

namespace TradingPlatform.BusinessLayer.Integration;

/// <summary>An open position, new or changed.</summary>
[ProtoContract]
public partial class MessageOpenPosition : Message
{
    [ProtoMember(1)]
    public string SymbolId { get; set; }
    [ProtoMember(2)]
    public string PositionId { get; set; }
    [ProtoMember(3)]
    public string AccountId { get; set; }
    [ProtoMember(4)]
    public Side Side { get; set; }
    [ProtoMember(5)]
    public double Quantity { get; set; }
    [ProtoMember(6)]
    public double OpenPrice { get; set; }
    [ProtoMember(7)]
    public DateTime OpenTime { get; set; }
    [ProtoMember(8)]
    public string OpenOrderId { get; set; }
    [ProtoMember(9)]
    public double LiquidationPrice { get; set; } = double.NaN;

    public MessageOpenPosition()
    { }

    public MessageOpenPosition(string symbolId)
    {
        this.SymbolId = symbolId;
    }
}
