using ProtoBuf;

namespace TradingPlatform.BusinessLayer.Integration;

/// <summary>An instrument the connection offers.</summary>
[ProtoContract]
public partial class MessageSymbol : MessageSymbolInfo
{
    // Id, Name, Description, SymbolType, ExchangeId and HistoryType are members of MessageSymbolInfo.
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

    public MessageSymbol()
    { }

    public MessageSymbol(string id)
        : base(id)
    { }
}
