namespace TradingPlatform.BusinessLayer.RiskManagement.Rules;

/// <summary>The account's open (unrealized) P/L, all its positions together, against the limit.</summary>
public class OpenLossRiskRule : PNLRiskRule
{
    public OpenLossRiskRule() : base(RiskRuleType.UnrealizedPNLLimiter)
    {
    }

    protected override double CurrentPnL(RiskCheckContext context)
        => (context.Account?.Connection?.BusinessObjects.Positions ?? Array.Empty<Position>())
            .Where(p => p.Account == context.Account).Sum(p => p.NetPnL?.Value ?? p.GrossPnL?.Value ?? 0);
}
