namespace TradingPlatform.BusinessLayer.RiskManagement;

/// <summary>
/// Takes its action every day from a time of day (UTC) on: with <see cref="RiskRuleActionType.RefuseOrders"/>, orders
/// placed from that time to the end of the UTC day are refused.
/// </summary>
public class AutoActionRiskRule : WithActionRiskRule
{
    public TimeSpan ActionUTCTime { get; set; } = new(23, 0, 0);

    public AutoActionRiskRule() : base(RiskRuleType.AutoAction)
    {
    }

    public override string Check(RiskCheckContext context)
        => context.UtcNow.TimeOfDay >= this.ActionUTCTime ? $"Trading is stopped from {this.ActionUTCTime:hh\\:mm} UTC" : null;
}
