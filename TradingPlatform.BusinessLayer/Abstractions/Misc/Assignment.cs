namespace TradingPlatform.BusinessLayer.Abstractions.Misc;

/// <summary>
/// Assigns a template (<see cref="Container"/>) to a connection, exchange, symbol or account, each given by id; the
/// business objects are looked up on the program's connections.
/// </summary>
public abstract class Assignment : IUniqueID
{
    public abstract string UniqueId { get; set; }
    public abstract string ConnectionId { get; set; }
    public abstract string ExchangeId { get; set; }
    public abstract string SymbolId { get; set; }
    public virtual string AccountId { get; set; }
    public abstract bool IsActive { get; set; }

    /// <summary>The assigned template, or null.</summary>
    public abstract IContainer Container { get; }

    public Connection Connection => Core.Instance.Connections[this.ConnectionId];

    public Exchange Exchange => this.ExchangeId == null ? null : this.Connection?.BusinessObjects.Exchanges.FirstOrDefault(e => e.Id == this.ExchangeId);

    public Account Account => this.AccountId == null ? null : this.Connection?.BusinessObjects.GetAccount(this.AccountId);

    public Symbol Symbol => this.SymbolId == null ? null : Core.Instance.GetSymbol(new GetSymbolRequestParameters { SymbolId = this.SymbolId }, this.ConnectionId);

    /// <summary>A new assignment of the same kind (a new id) with these values.</summary>
    public abstract Assignment Create(string containerId, string connectionId, string exchangeId, string symbolId, string accountId);
}
