namespace TradingPlatform.BusinessLayer.RiskManagement;

/// <summary>
/// Caps open quantity after the order: <see cref="RiskRuleType.SymbolPositionQuantityLimiter"/> the symbol's net
/// position, <see cref="RiskRuleType.PositionQuantityLimiter"/> the sum of the account's net positions. An order that
/// doesn't raise it passes (closing stays possible).
/// </summary>
public class PositionsQuantityLimiterRiskRule : RiskRule
{
    public double MaxQuantity { get; set; } = 1;

    public PositionsQuantityLimiterRiskRule(RiskRuleType type = RiskRuleType.PositionQuantityLimiter) : base(type)
    {
    }

    public override string Check(RiskCheckContext context)
    {
        var net = context.NetPositions();
        double before = net.GetValueOrDefault(context.Symbol.Id);
        double after = before + context.SignedQuantity;
        double others = this.Type == RiskRuleType.SymbolPositionQuantityLimiter ? 0
            : net.Where(p => p.Key != context.Symbol.Id).Sum(p => Math.Abs(p.Value));
        if (Math.Abs(after) <= Math.Abs(before) || others + Math.Abs(after) <= this.MaxQuantity)
            return null;
        return $"Position quantity {others + Math.Abs(after)} would exceed the limit {this.MaxQuantity}";
    }
}
