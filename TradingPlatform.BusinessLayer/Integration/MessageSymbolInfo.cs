using ProtoBuf;

namespace TradingPlatform.BusinessLayer.Integration;

/// <summary>
/// What a vendor tells about an instrument in a list (search results, strikes, future contracts); a MessageSymbol
/// is one with all its trading details.
/// </summary>
[ProtoContract]
[ProtoInclude(100, typeof(MessageSymbol))]
public partial class MessageSymbolInfo : Message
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
    public HistoryType HistoryType { get; set; }
    [ProtoMember(7)]
    public string UnderlierId { get; set; }
    [ProtoMember(8)]
    public DateTime ExpirationDate { get; set; }
    [ProtoMember(9)]
    public double StrikePrice { get; set; } = double.NaN;
    [ProtoMember(10)]
    public OptionType OptionType { get; set; }
    [ProtoMember(11)]
    public string Root { get; set; }
    [ProtoMember(12)]
    public string OptionSerieId { get; set; }

    public AvailableDerivatives AvailableOptions { get; set; }
    public AvailableDerivatives AvailableFutures { get; set; }

    /// <summary>Price steps of the instrument (one step for all prices, or steps by price range).</summary>
    [ProtoMember(13)]
    public List<VariableTick> VariableTickList { get; set; }

    public MessageSymbolInfo()
    { }

    public MessageSymbolInfo(string id)
    {
        this.Id = id;
    }
}
