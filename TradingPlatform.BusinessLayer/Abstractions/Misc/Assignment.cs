namespace TradingPlatform.BusinessLayer.Abstractions.Misc;

/// <summary>
/// Assigns a template (<see cref="Container"/>) to a scope: a connection, an account, an exchange and a symbol, each
/// one left empty meaning all of them. The assignment screen edits it and makes the new one with <see cref="Create"/>.
/// </summary>
public abstract class Assignment : IUniqueID
{
    public string UniqueId { get; protected internal set; } = Guid.NewGuid().ToString("N");
    public string ContainerId { get; set; }
    public string ConnectionId { get; set; }
    public string ExchangeId { get; set; }
    public string SymbolId { get; set; }
    public string AccountId { get; set; }
    public bool IsActive { get; set; } = true;

    protected Assignment(string containerId, string connectionId, string exchangeId, string symbolId, string accountId)
    {
        this.ContainerId = containerId;
        this.ConnectionId = connectionId;
        this.ExchangeId = exchangeId;
        this.SymbolId = symbolId;
        this.AccountId = accountId;
    }

    public Connection Connection => string.IsNullOrEmpty(this.ConnectionId) ? null : Core.Instance.Connections[this.ConnectionId];

    public Account Account => string.IsNullOrEmpty(this.AccountId) ? null
        : (this.Connection != null ? new[] { this.Connection } : Core.Instance.Connections.Connected)
            .Select(c => c.BusinessObjects.GetAccount(this.AccountId)).FirstOrDefault(a => a != null);

    public Exchange Exchange => string.IsNullOrEmpty(this.ExchangeId) ? null
        : (this.Connection != null ? new[] { this.Connection } : Core.Instance.Connections.Connected)
            .SelectMany(c => c.BusinessObjects.Exchanges).FirstOrDefault(e => e.Id == this.ExchangeId);

    public Symbol Symbol => string.IsNullOrEmpty(this.SymbolId) ? null
        : (this.Connection != null ? new[] { this.Connection } : Core.Instance.Connections.Connected)
            .Select(c => c.BusinessObjects.GetSymbol(this.SymbolId)).FirstOrDefault(s => s != null);

    /// <summary>The assigned template.</summary>
    public IContainer Container => this.GetContainer();

    protected abstract IContainer GetContainer();

    /// <summary>A new assignment of this kind with the scope chosen in the assignment screen (its id kept).</summary>
    public abstract Assignment Create(string containerId, string connectionId, string exchangeId, string symbolId, string accountId);

    /// <summary>Whether the assignment covers an operation of this account on this symbol (an empty part covers all).</summary>
    public bool Covers(Account account, Symbol symbol)
    {
        var connectionId = account?.ConnectionId ?? symbol?.ConnectionId;
        return (string.IsNullOrEmpty(this.ConnectionId) || this.ConnectionId == connectionId)
            && (string.IsNullOrEmpty(this.AccountId) || this.AccountId == account?.Id)
            && (string.IsNullOrEmpty(this.ExchangeId) || this.ExchangeId == symbol?.ExchangeId)
            && (string.IsNullOrEmpty(this.SymbolId) || this.SymbolId == symbol?.Id);
    }
}
