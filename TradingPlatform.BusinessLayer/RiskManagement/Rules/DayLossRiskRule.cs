namespace TradingPlatform.BusinessLayer.RiskManagement.Rules;

/// <summary>The account's realized P/L of the current UTC day (its trades' net P/L) against the limit.</summary>
public class DayLossRiskRule : PNLRiskRule
{
    public DayLossRiskRule() : base(RiskRuleType.RealizedDailyPNLLimiter)
    {
    }

    protected override double CurrentPnL(RiskCheckContext context)
        => context.Trades().Where(t => t.DateTime.Date == context.UtcNow.Date).Sum(RiskCheckContext.PnLValue);
}
