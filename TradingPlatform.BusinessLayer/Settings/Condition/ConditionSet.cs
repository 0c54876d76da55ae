namespace TradingPlatform.BusinessLayer.Settings.Condition;

/// <summary>A group of condition rows that all must hold.</summary>
public class ConditionSet
{
    public List<ConditionItem> ConditionItems { get; set; } = new();

    public ConditionSet()
    { }

    public ConditionSet(ConditionSet set)
    {
        this.ConditionItems = set.ConditionItems.Select(i => new ConditionItem(i)).ToList();
    }
}
