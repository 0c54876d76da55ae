namespace TradingPlatform.BusinessLayer.RiskManagement.Rules;

/// <summary>Refuses orders on a symbol whose last quote is older than <see cref="MaxDataLatencyMS"/>.</summary>
public class DataLatencyRiskRule : RiskRule
{
    public int MaxDataLatencyMS { get; set; } = 5000;

    public DataLatencyRiskRule() : base(RiskRuleType.DataLatencyLimiter)
    {
    }

    public override string Check(RiskCheckContext context)
    {
        var last = context.Symbol?.LastDateTime ?? default;
        return last != default && (context.UtcNow - last).TotalMilliseconds > this.MaxDataLatencyMS
            ? $"The symbol's data is older than {this.MaxDataLatencyMS} ms" : null;
    }
}
