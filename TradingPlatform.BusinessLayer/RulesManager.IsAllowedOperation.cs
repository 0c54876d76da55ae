namespace TradingPlatform.BusinessLayer
{
    public sealed partial class RulesManager
    {
        /// <summary>Whether an operation is allowed for the account and symbol: the rule named after the operation
        /// (the chart's trading overlay asks by operation).</summary>
        public RuleCheckResult IsAllowed(TradingOperation operation, Account account, Symbol symbol = null)
            => this.IsAllowed(operation?.Name ?? nameof(TradingOperation.None), account, symbol);
    }
}
