using ProtoBuf;

namespace TradingPlatform.BusinessLayer.Integration;

/// <summary>An instrument the connection offers.</summary>
[ProtoContract]
public partial class MessageSymbol : Message
{
    [ProtoMember(1)]
    public string Id { get; set; }
    [ProtoMember(2)]
    public string Name { get; set; }
    [ProtoMember(3)]
    public string Description { get; set; }
    [ProtoMember(4)]
    public SymbolType SymbolType { get; set; }
    [ProtoMember(5)]
    public string ExchangeId { get; set; }
    [ProtoMember(6)]
    public string ProductAssetId { get; set; }
    [ProtoMember(7)]
    public string QuotingCurrencyAssetID { get; set; }
    [ProtoMember(8)]
    public double LotSize { get; set; } = 1;
    [ProtoMember(9)]
    public double MinLot { get; set; } = 1;
    [ProtoMember(10)]
    public double MaxLot { get; set; } = double.MaxValue;
    [ProtoMember(11)]
    public double LotStep { get; set; } = 1;
    [ProtoMember(12)]
    public double TickSize { get; set; } = 0.01;
    [ProtoMember(13)]
    public HistoryType HistoryType { get; set; }

    public MessageSymbol()
    { }

    public MessageSymbol(string id)
    {
        this.Id = id;
    }
}
