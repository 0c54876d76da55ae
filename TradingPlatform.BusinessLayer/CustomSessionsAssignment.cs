using TradingPlatform.BusinessLayer.Abstractions.Misc;

namespace TradingPlatform.BusinessLayer;

/// <summary>
/// Assigns a sessions template to a symbol, an exchange or a connection (the narrowest one set wins, see
/// <see cref="CustomSessionsAssignments.Find"/>). Two assignments are equal when they assign the same template to the
/// same connection, exchange and symbol (the sessions manager refuses such a clone); lists compare by UniqueId.
/// </summary>
public class CustomSessionsAssignment : Assignment
{
    public CustomSessionsAssignment(string containerId)
        : base(containerId, null, null, null, null)
    {
    }

    /// <summary>A copy of the assignment (same id).</summary>
    public CustomSessionsAssignment(CustomSessionsAssignment other)
        : base(other.ContainerId, other.ConnectionId, other.ExchangeId, other.SymbolId, other.AccountId)
    {
        this.UniqueId = other.UniqueId;
        this.IsActive = other.IsActive;
    }

    /// <summary>The assigned template, looked up in the program's templates.</summary>
    public new ISessionsContainer Container => this.ContainerId == null ? null : Core.Instance.CustomSessions[this.ContainerId];

    protected override IContainer GetContainer() => this.Container;

    public override bool Equals(object obj) => obj is CustomSessionsAssignment other && other.ContainerId == this.ContainerId
        && other.ConnectionId == this.ConnectionId && other.ExchangeId == this.ExchangeId && other.SymbolId == this.SymbolId;

    public override int GetHashCode() => HashCode.Combine(this.ContainerId, this.ConnectionId, this.ExchangeId, this.SymbolId);

    public override Assignment Create(string containerId, string connectionId, string exchangeId, string symbolId, string accountId)
        => new CustomSessionsAssignment(containerId) { ConnectionId = connectionId, ExchangeId = exchangeId, SymbolId = symbolId, AccountId = accountId };
}
