namespace TradingPlatform.BusinessLayer
{
    public partial class SettingItemRelationEnability
    {
        /// <summary>How the parents combine when the relation reads several: And (all must match) or Or (one is enough).</summary>
        public MultipleRelationCondition MultipleRelationCondition { get; set; } = MultipleRelationCondition.And;

        /// <summary>Lets the dependent setting be edited while each parent's value (all of them, or one with Or) is one of its values.</summary>
        public SettingItemRelationEnability(Dictionary<string, IEnumerable<object>> dependencies)
            : base(dependencies)
        { }

        public override bool Apply(SettingItem dependentItem, IEnumerable<SettingItem> items, bool isPopulating = false)
        {
            if (this.RelationDelegate != null)
                return base.Apply(dependentItem, items, isPopulating);
            bool? enabled = null;
            foreach (var parentName in this.Dependencies.Keys)
            {
                var parent = items.GetItemByName(parentName);
                if (parent == null)
                    continue;
                bool match = this.Matches(parentName, parent.Value);
                enabled = enabled == null ? match : this.MultipleRelationCondition == MultipleRelationCondition.And ? enabled.Value && match : enabled.Value || match;
            }
            if (enabled == null)
                return false;
            dependentItem.Enabled = enabled.Value;
            return true;
        }
    }
}
