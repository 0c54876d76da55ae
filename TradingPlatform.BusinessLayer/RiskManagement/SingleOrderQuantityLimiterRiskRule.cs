namespace TradingPlatform.BusinessLayer.RiskManagement;

/// <summary>
/// Caps order quantity: <see cref="RiskRuleType.OrderQuantityLimiter"/> caps one order's quantity,
/// <see cref="RiskRuleType.SymbolOrderQuantityLimiter"/> the account's working quantity on the symbol with the new order.
/// </summary>
public class SingleOrderQuantityLimiterRiskRule : RiskRule
{
    public double MaxQuantity { get; set; } = 1;

    public SingleOrderQuantityLimiterRiskRule(RiskRuleType type = RiskRuleType.OrderQuantityLimiter) : base(type)
    {
    }

    public override string Check(RiskCheckContext context)
    {
        double quantity = context.Request.Quantity;
        if (this.Type == RiskRuleType.SymbolOrderQuantityLimiter)
            quantity += (context.Account?.Connection?.BusinessObjects.Orders ?? Array.Empty<Order>())
                .Where(o => o.Account == context.Account && o.Symbol == context.Symbol)
                .Sum(o => o.RemainingQuantity);
        return quantity > this.MaxQuantity ? $"Order quantity {quantity} exceeds the limit {this.MaxQuantity}" : null;
    }
}
