namespace TradingPlatform.BusinessLayer;

/// <summary>
/// Assigns a sessions template to a symbol, an exchange or a connection (the narrowest one set wins, see
/// <see cref="CustomSessionsAssignments.Find"/>). Two assignments are equal when they have the same id.
/// </summary>
public class CustomSessionsAssignment
{
    public string UniqueId { get; set; } = Guid.NewGuid().ToString("N");
    public string ContainerId { get; set; }
    public string ConnectionId { get; set; }
    public string ExchangeId { get; set; }
    public string SymbolId { get; set; }
    public bool IsActive { get; set; } = true;

    public CustomSessionsAssignment(string containerId) => this.ContainerId = containerId;

    /// <summary>A copy of the assignment (same id).</summary>
    public CustomSessionsAssignment(CustomSessionsAssignment other)
    {
        this.UniqueId = other.UniqueId;
        this.ContainerId = other.ContainerId;
        this.ConnectionId = other.ConnectionId;
        this.ExchangeId = other.ExchangeId;
        this.SymbolId = other.SymbolId;
        this.IsActive = other.IsActive;
    }

    /// <summary>The assigned template, looked up in the program's templates.</summary>
    public ISessionsContainer Container => this.ContainerId == null ? null : Core.Instance.CustomSessions[this.ContainerId];

    public override bool Equals(object obj) => obj is CustomSessionsAssignment other && other.UniqueId == this.UniqueId;

    public override int GetHashCode() => this.UniqueId?.GetHashCode() ?? 0;
}
