namespace TradingPlatform.BusinessLayer.RiskManagement.Rules;

/// <summary>The worst open P/L of one of the account's positions against the limit.</summary>
public class SingleOpenLossRiskRule : PNLRiskRule
{
    public SingleOpenLossRiskRule(RiskRuleType type = RiskRuleType.UnrealizedPNLLimiter) : base(type)
    {
    }

    protected override double CurrentPnL(RiskCheckContext context)
        => (context.Account?.Connection?.BusinessObjects.Positions ?? Array.Empty<Position>())
            .Where(p => p.Account == context.Account).Select(p => p.NetPnL?.Value ?? p.GrossPnL?.Value ?? 0).DefaultIfEmpty(0).Min();
}
