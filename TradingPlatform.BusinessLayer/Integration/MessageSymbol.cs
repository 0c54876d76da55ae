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
    /// <summary>The tick size; a vendor that gives only a tick list (e.g. 035's Oanda and Quandl) has the list's first tick.</summary>
    [ProtoMember(12)]
    public double TickSize
    {
        get => this.tickSize ?? this.VariableTickList?.FirstOrDefault()?.TickSize ?? 0.01;
        set => this.tickSize = value;
    }
    private double? tickSize;

    public MessageSymbol()
    { }

    public MessageSymbol(string id)
        : base(id)
    { }
}
