using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Serialization;

namespace TradingPlatform.BusinessLayer;

/// <summary>The symbol as the vendor messages it came from (007's simulation controls put the chosen symbols into the
/// snapshot of a Market Replay or Trading Simulator connection).</summary>
public partial class Symbol : IMessageBuilder<MessageSymbol>, IMessageBuilder<DayBar>
{
    /// <summary>The symbol's volume-analysis metadata (none unless its vendor gave one).</summary>
    public VolumeAnalysisMetadata VolumeAnalysisMetadata { get; internal set; } = new();

    /// <summary>The symbol's exchange: the connection's exchange of that id, else one made from the id (a vendor that
    /// names no exchange gives its symbols one exchange, named after the connection).</summary>
    private void UpdateExchange(MessageSymbol message)
    {
        this.ExchangeId = message.ExchangeId ?? this.ExchangeId;
        string id = this.ExchangeId ?? this.ConnectionId ?? string.Empty;
        this.Exchange = this.Connection?.BusinessObjects.Exchanges.FirstOrDefault(e => e.Id == id)
            ?? (this.Exchange?.Id == id ? this.Exchange : new Exchange { Id = id, ExchangeName = this.ExchangeId ?? this.Connection?.Name ?? id, ConnectionId = this.ConnectionId });
    }

    MessageSymbol IMessageBuilder<MessageSymbol>.BuildMessage() => new(this.Id)
    {
        Name = this.Name,
        Description = this.Description,
        SymbolType = this.SymbolType,
        ExchangeId = this.Exchange?.Id,
        HistoryType = this.HistoryType,
        UnderlierId = this.UnderlierId,
        ExpirationDate = this.ExpirationDate,
        StrikePrice = this.StrikePrice,
        OptionType = this.OptionType,
        Root = this.Root,
        OptionSerieId = this.OptionSerie?.Id,
        VariableTickList = this.VariableTickList?.ToList(),
        ProductAssetId = this.Product?.Id,
        QuotingCurrencyAssetID = this.QuotingCurrency?.Id,
        QuotingType = this.QuotingType,
        LotSize = this.LotSize,
        MinLot = this.MinLot,
        MaxLot = this.MaxLot,
        LotStep = this.LotStep,
        TickSize = this.TickSize,
        NettingType = this.NettingType,
        HistoryMetadata = this.HistoryMetadata,
    };

    DayBar IMessageBuilder<DayBar>.BuildMessage() => new(this.Id, this.LastQuoteTime)
    {
        Bid = this.Bid,
        BidSize = this.BidSize,
        Ask = this.Ask,
        AskSize = this.AskSize,
        Last = this.Last,
        LastSize = this.LastSize,
    };
}
