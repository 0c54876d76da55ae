namespace TradingPlatform.BusinessLayer.RiskManagement;

/// <summary>
/// Caps open quantity on one side (<see cref="Side"/>) after the order: per symbol
/// (<see cref="RiskRuleType.SymbolPositionQuantityBySideLimiter"/>) or the account's sum over its symbols
/// (<see cref="RiskRuleType.PositionQuantityBySideLimiter"/>). An order that doesn't raise it passes.
/// </summary>
public class PositionsQuantityBySideLimiterRiskRule : RiskRule
{
    public Side Side { get; set; } = Side.Buy;

    public double MaxQuantity { get; set; } = 1;

    public PositionsQuantityBySideLimiterRiskRule(RiskRuleType type = RiskRuleType.PositionQuantityBySideLimiter) : base(type)
    {
    }

    public override string Check(RiskCheckContext context)
    {
        int sign = this.Side == Side.Buy ? 1 : -1;
        var net = context.NetPositions();
        double before = Math.Max(0, sign * net.GetValueOrDefault(context.Symbol.Id));
        double after = Math.Max(0, sign * (net.GetValueOrDefault(context.Symbol.Id) + context.SignedQuantity));
        double others = this.Type == RiskRuleType.SymbolPositionQuantityBySideLimiter ? 0
            : net.Where(p => p.Key != context.Symbol.Id).Sum(p => Math.Max(0, sign * p.Value));
        if (after <= before || others + after <= this.MaxQuantity)
            return null;
        return $"{this.Side} position quantity {others + after} would exceed the limit {this.MaxQuantity}";
    }
}
