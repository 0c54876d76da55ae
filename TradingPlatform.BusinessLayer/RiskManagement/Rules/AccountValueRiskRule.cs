namespace TradingPlatform.BusinessLayer.RiskManagement.Rules;

/// <summary>A minimum account balance: orders are refused once the balance is at or below <see cref="Value"/> (kept as
/// an int or a double, as the screen edits it).</summary>
public class AccountValueRiskRule : WithActionRiskRule
{
    public object Value { get; set; } = 0d;

    public AccountValueRiskRule(RiskRuleType type = RiskRuleType.AccountValueLimiter) : base(type)
    {
    }

    public override string Check(RiskCheckContext context)
    {
        double limit = Convert.ToDouble(this.Value);
        return context.Account != null && context.Account.Balance <= limit ? $"The account balance is at or below {limit}" : null;
    }
}
