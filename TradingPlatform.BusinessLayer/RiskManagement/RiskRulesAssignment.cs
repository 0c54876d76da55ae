using TradingPlatform.BusinessLayer.Abstractions.Misc;

namespace TradingPlatform.BusinessLayer.RiskManagement;

/// <summary>Assigns a risk rules plan (its id: <see cref="Assignment.ContainerId"/>) to a connection, account and exchange.</summary>
public class RiskRulesAssignment : Assignment
{
    public RiskRulesAssignment(string containerId, string connectionId, string exchangeId, string symbolId, string accountId)
        : base(containerId, connectionId, exchangeId, symbolId, accountId)
    {
    }

    /// <summary>A copy of the assignment; with <paramref name="newId"/> a new one (its own id).</summary>
    public RiskRulesAssignment(RiskRulesAssignment other, bool newId)
        : base(other.ContainerId, other.ConnectionId, other.ExchangeId, other.SymbolId, other.AccountId)
    {
        this.IsActive = other.IsActive;
        if (!newId)
            this.UniqueId = other.UniqueId;
    }

    /// <summary>The assigned plan, as the risk manager holds it.</summary>
    public new RiskRulesPlan Container
        => Core.Instance.RiskManager.TryGetRiskRulesPlan(this.ContainerId, out var plan) ? plan : null;

    protected override IContainer GetContainer() => this.Container;

    public override Assignment Create(string containerId, string connectionId, string exchangeId, string symbolId, string accountId)
        => new RiskRulesAssignment(containerId, connectionId, exchangeId, symbolId, accountId) { UniqueId = this.UniqueId, IsActive = this.IsActive };
}
