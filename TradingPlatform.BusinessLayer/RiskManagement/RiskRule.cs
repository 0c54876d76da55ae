namespace TradingPlatform.BusinessLayer.RiskManagement;

/// <summary>
/// One rule of a risk plan: its kind and whether it is on. Before an order goes to its vendor the core asks each active
/// rule of each active assignment covering the order's account (<see cref="RiskManager.CheckOrder"/>); a rule answers
/// why it refuses the order, or null.
/// </summary>
public abstract class RiskRule : ICloneable
{
    public RiskRuleType Type { get; }

    public bool IsActive { get; set; }

    protected RiskRule(RiskRuleType type) => this.Type = type;

    /// <summary>Why the order breaks the rule, or null where it keeps it.</summary>
    public virtual string Check(RiskCheckContext context) => null;

    public virtual object Clone() => this.MemberwiseClone();
}
