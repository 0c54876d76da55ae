namespace TradingPlatform.BusinessLayer;

/// <summary>
/// Answers whether a trading rule allows something: the rule of that name that the vendor of the symbol's (or account's)
/// connection set, for the account or for the whole connection. A rule the vendor didn't set allows.
/// </summary>
public sealed partial class RulesManager
{
    public RuleCheckResult IsAllowed(string ruleName, Symbol symbol) => this.IsAllowed(ruleName, null, symbol);

    public RuleCheckResult IsAllowed(string ruleName, Account account, Symbol symbol = null)
    {
        var connection = symbol?.Connection ?? account?.Connection;
        if (connection == null || !connection.TryGetRule(ruleName, account?.Id, out var value))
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

/// <summary>The answer of a rules check.</summary>
public class RuleCheckResult
{
    public TradingOperationStatus Status { get; private set; }
    public string Reason { get; private set; }

    public static RuleCheckResult Allowed => new() { Status = TradingOperationStatus.Success };

    public static RuleCheckResult NotAllowed(string reason) => new() { Status = TradingOperationStatus.NotAllowed, Reason = reason };
}
