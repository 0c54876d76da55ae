namespace TradingPlatform.BusinessLayer.RiskManagement.Rules;

/// <summary>A P/L limit: the rule refuses orders once the P/L it measures is at or below <see cref="Value"/> (a loss
/// limit is a negative value, e.g. −500).</summary>
public abstract class PNLRiskRule : WithActionRiskRule
{
    public double Value { get; set; } = -1000;

    protected PNLRiskRule(RiskRuleType type) : base(type)
    {
    }

    /// <summary>The P/L the rule measures for the order's account.</summary>
    protected abstract double CurrentPnL(RiskCheckContext context);

    public override string Check(RiskCheckContext context)
    {
        double pnl = this.CurrentPnL(context);
        return pnl <= this.Value ? $"{this.Type.GetDescription()} {this.Value} is reached ({pnl})" : null;
    }
}
