namespace TradingPlatform.BusinessLayer.Settings.Condition;

/// <summary>A condition: groups of rows; it holds when any group holds (a group holds when all its rows do).</summary>
public class ConditionData
{
    public List<ConditionSet> ConditionGroups { get; set; } = new();

    public ConditionData()
    { }

    /// <summary>A copy of the condition (its groups and rows are new: editing one leaves the other); null gives an empty
    /// condition.</summary>
    public ConditionData(ConditionData data)
    {
        if (data != null)
            this.ConditionGroups = data.ConditionGroups.Select(g => new ConditionSet(g)).ToList();
    }
}
