namespace TradingPlatform.BusinessLayer;

public sealed partial class RulesManager
{
    /// <summary>The rule for the account and symbol; the order type's connection answers where the symbol has none
    /// (046's order entry asks per order type).</summary>
    public RuleCheckResult IsAllowed(string ruleName, Account account, Symbol symbol, OrderType orderType)
    {
        if (symbol?.Connection != null || account?.Connection != null || orderType?.ConnectionId == null)
            return this.IsAllowed(ruleName, account, symbol);
        return this.IsAllowed(ruleName, orderType.ConnectionId);
    }

    /// <summary>The connection-wide rule of the connection of that id.</summary>
    public RuleCheckResult IsAllowed(string ruleName, string connectionId)
    {
        var connection = connectionId == null ? null : Core.Instance.Connections[connectionId];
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
