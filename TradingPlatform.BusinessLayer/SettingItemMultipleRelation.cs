namespace TradingPlatform.BusinessLayer;

/// <summary>
/// Several relations on one setting. Each is applied; where they decide visibility (or enability), the results combine
/// by MultipleRelationCondition (And by default).
/// </summary>
public class SettingItemMultipleRelation : SettingItemRelation
{
    private readonly List<SettingItemRelation> relations;

    public MultipleRelationCondition MultipleRelationCondition { get; set; } = MultipleRelationCondition.And;

    public IReadOnlyList<SettingItemRelation> Relations => this.relations;

    public SettingItemMultipleRelation(params SettingItemRelation[] relations)
        : base(null)
    {
        this.relations = relations?.Where(r => r != null).ToList() ?? new List<SettingItemRelation>();
    }

    public override IEnumerable<string> ParentNames => this.relations.SelectMany(r => r.ParentNames).Distinct();

    public void AddRelation(SettingItemRelation relation) => this.relations.Add(relation);

    public void InsertRelation(int index, SettingItemRelation relation) => this.relations.Insert(index, relation);

    public override bool Apply(SettingItem dependentItem, IEnumerable<SettingItem> items, bool isPopulating = false)
    {
        bool handled = false;
        bool? visible = null;
        bool? enabled = null;
        foreach (var relation in this.relations)
        {
            dependentItem.Visible = true;
            dependentItem.Enabled = true;
            if (!relation.Apply(dependentItem, items, isPopulating))
                continue;
            handled = true;
            if (relation is SettingItemRelationVisibility or SettingItemMultipleRelation)
                visible = this.Combine(visible, dependentItem.Visible);
            if (relation is SettingItemRelationEnability or SettingItemMultipleRelation)
                enabled = this.Combine(enabled, dependentItem.Enabled);
        }

        dependentItem.Visible = visible ?? true;
        dependentItem.Enabled = enabled ?? true;
        return handled;
    }

    private bool Combine(bool? current, bool next)
        => current == null ? next : this.MultipleRelationCondition == MultipleRelationCondition.And ? current.Value && next : current.Value || next;
}
