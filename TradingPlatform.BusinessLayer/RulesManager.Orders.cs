namespace TradingPlatform.BusinessLayer;

public sealed partial class RulesManager
{
    /// <summary>The rule for the account and symbol (the vendors set rules per account, not per order type).</summary>
    public RuleCheckResult IsAllowed(string ruleName, Account account, Symbol symbol, OrderType orderType)
        => this.IsAllowed(ruleName, account, symbol);

    /// <summary>The rule as the connection sets it for all its accounts.</summary>
    public RuleCheckResult IsAllowed(string ruleName, string connectionId)
    {
        var connection = Core.Instance.Connections[connectionId];
        if (connection == null || !connection.TryGetRule(ruleName, null, out var value))
            return RuleCheckResult.Allowed;
        bool allowed = value switch
        {
            bool flag => flag,
            string text when bool.TryParse(text, out bool parsed) => parsed,
            _ => value != null
        };
        return allowed ? RuleCheckResult.Allowed : RuleCheckResult.NotAllowed($"Rule '{ruleName}' doesn't allow it");
    }
}
