namespace TradingPlatform.BusinessLayer;

public partial class SettingItemRelationVisibility
{
    /// <summary>How the parents combine when the relation reads several: And (all must match) or Or (one is enough).</summary>
    public MultipleRelationCondition MultipleRelationCondition { get; set; } = MultipleRelationCondition.And;

    /// <summary>Shows the dependent setting while each parent's value (all of them, or one with Or) is one of its values.</summary>
    public SettingItemRelationVisibility(Dictionary<string, IEnumerable<object>> dependencies)
        : base(dependencies)
    { }

    public override bool Apply(SettingItem dependentItem, IEnumerable<SettingItem> items, bool isPopulating = false)
    {
        if (this.RelationDelegate != null)
            return base.Apply(dependentItem, items, isPopulating);
        bool? visible = null;
        foreach (var parentName in this.Dependencies.Keys)
        {
            var parent = items.GetItemByName(parentName);
            if (parent == null)
                continue;
            bool match = this.Matches(parentName, parent.Value);
            visible = visible == null ? match : this.MultipleRelationCondition == MultipleRelationCondition.And ? visible.Value && match : visible.Value || match;
        }
        if (visible == null)
            return false;
        dependentItem.Visible = visible.Value;
        return true;
    }
}
