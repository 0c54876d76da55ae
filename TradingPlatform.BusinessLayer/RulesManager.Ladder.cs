namespace TradingPlatform.BusinessLayer;

public sealed partial class RulesManager
{
    /// <summary>Whether an operation is allowed for a symbol: the rule named after the operation (the ladder asks so).</summary>
    public RuleCheckResult IsAllowed(TradingOperation operation, Symbol symbol)
        => this.IsAllowed(operation?.Name ?? nameof(TradingOperation.None), null, symbol);
}
