namespace TradingPlatform.BusinessLayer;

/// <summary>A kind of trading operation a panel asks about (None: trading as such).</summary>
public partial class TradingOperation
{
    public string Name { get; }

    public TradingOperation(string name)
    {
        this.Name = name;
    }

    public static TradingOperation None { get; } = new(nameof(None));

    public override string ToString() => this.Name;
}

/// <summary>What a trading operation is about: its symbol and account.</summary>
public partial class TradingOperationParameters
{
    public Symbol Symbol { get; set; }
    public Account Account { get; set; }
}

/// <summary>Whether the platform allows trading operations.</summary>
public static partial class TradingOperations
{
    /// <summary>
    /// Whether the operation is allowed: the symbol's and the account's connections are connected (and one connection
    /// where both are given), and the connection's trading rule allows it.
    /// </summary>
    public static RuleCheckResult IsAllowed(TradingOperation operation, TradingOperationParameters parameters)
    {
        var symbol = parameters?.Symbol;
        var account = parameters?.Account;
        if (symbol?.Connection is { Connected: false } || account?.Connection is { Connected: false })
            return RuleCheckResult.NotAllowed("The connection is not connected");
        if (symbol != null && account != null && symbol.ConnectionId != account.ConnectionId)
            return RuleCheckResult.NotAllowed("The symbol and the account are of different connections");
        return Core.Instance.RulesManager.IsAllowed(operation?.Name ?? nameof(TradingOperation.None), account, symbol);
    }
}
