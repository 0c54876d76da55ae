namespace TradingPlatform.BusinessLayer;

/// <summary>The look-ups the symbol lookup makes over the connected connections.</summary>
public sealed partial class Core
{
    /// <summary>The exchanges of the connected connections.</summary>
    public Exchange[] Exchanges => this.Connections.Connected.SelectMany(c => c.BusinessObjects.Exchanges).ToArray();

    /// <summary>The kinds of the connected connections' symbols.</summary>
    public SymbolType[] SymbolTypes => this.Connections.Connected.SelectMany(c => c.BusinessObjects.SymbolTypes).Distinct().ToArray();

    /// <summary>The futures of an underlier, from its connection.</summary>
    public IList<Symbol> GetFutureContracts(Symbol underlier)
        => this.GetFutureContracts(new GetFutureContractsRequestParameters { ConnectionId = underlier.ConnectionId, UnderlierId = underlier.Id, ExchangeId = underlier.ExchangeId });

    /// <summary>The futures of a root on an exchange, from that connection.</summary>
    public IList<Symbol> GetFutureContracts(string root, string exchangeId, string connectionId)
        => this.GetFutureContracts(new GetFutureContractsRequestParameters { ConnectionId = connectionId, Root = root, ExchangeId = exchangeId });

    /// <summary>The option expirations of an underlier, from its connection.</summary>
    public IList<OptionSerie> GetOptionSeries(Symbol underlier)
    {
        var connection = underlier.Connection ?? this.Connections.Connected.FirstOrDefault(c => c.Id == underlier.ConnectionId);
        return connection?.GetOptionSeries(new GetOptionSeriesRequestParameters { ConnectionId = connection.Id, UnderlierId = underlier.Id, ExchangeId = underlier.ExchangeId }, underlier)
            ?? new List<OptionSerie>();
    }

    /// <summary>The options (strikes) of an expiration, from its connection.</summary>
    public IList<Symbol> GetStrikes(OptionSerie serie)
    {
        var connection = this.Connections.Connected.FirstOrDefault(c => c.Id == serie.ConnectionId);
        return connection?.GetStrikes(new GetStrikesRequestParameters
        {
            ConnectionId = connection.Id, UnderlierId = serie.UnderlierId, SerieId = serie.Id, ExchangeId = serie.ExchangeId, ExpirationDate = serie.ExpirationDate
        }) ?? new List<Symbol>();
    }
}
