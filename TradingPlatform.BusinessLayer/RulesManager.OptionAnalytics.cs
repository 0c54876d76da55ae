namespace TradingPlatform.BusinessLayer;

public sealed partial class RulesManager
{
    /// <summary>
    /// The number the vendor of the connection set for the rule (the option analytics panel's default strike
    /// count); -1 where the rule isn't set or isn't a number.
    /// </summary>
    public int GetIntValue(string ruleName, string connectionId)
    {
        var connection = connectionId == null ? null : Core.Instance.Connections[connectionId];
        if (connection == null || !connection.TryGetRule(ruleName, null, out var value))
            return -1;
        return value switch
        {
            int number => number,
            string text when int.TryParse(text, out int parsed) => parsed,
            _ => -1
        };
    }
}
