namespace TradingPlatform.PresentationLayer.Plugins;

/// <summary>
/// One group of a table alert's filter: its conditions all hold (AND); the alert's groups are ORed.
/// Written from its callers (Table.GetAletrsData, the table filter editors, Watchlist).
/// </summary>
public class ConditionGroup
{
    public List<ConditionItem> ConditionItems { get; set; } = new();
}
