namespace TradingPlatform.BusinessLayer.RiskManagement;

/// <summary>A rule that does something when breached (<see cref="ActionType"/>, one of <see cref="AvailableActionTypes"/>).</summary>
public abstract class WithActionRiskRule : RiskRule
{
    public RiskRuleActionType ActionType { get; set; } = RiskRuleActionType.RefuseOrders;

    public virtual RiskRuleActionType[] AvailableActionTypes => new[] { RiskRuleActionType.RefuseOrders };

    protected WithActionRiskRule(RiskRuleType type) : base(type)
    {
    }
}
