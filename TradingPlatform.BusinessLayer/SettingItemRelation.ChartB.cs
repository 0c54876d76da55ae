namespace TradingPlatform.BusinessLayer
{
    /// <summary>
    /// Whether the dependent setting is shown, given the parents' current values by name, the dependent setting and the
    /// settings at hand (the parents and the dependent one).
    /// </summary>
    public delegate bool SettingItemRelationCondition(IReadOnlyDictionary<string, object> relation, SettingItem settingItem, IList<SettingItem> settings);

    public partial class SettingItemRelation
    {
        /// <summary>A relation that shows the dependent setting while the condition holds (the TPO chart's settings).</summary>
        public SettingItemRelation(Dictionary<string, IEnumerable<object>> dependencies, SettingItemRelationCondition condition)
            : this(dependencies)
        {
            this.RelationDelegate = p =>
            {
                var parents = p.RelationValuesByParentItem.Keys.ToList();
                var values = new Dictionary<string, object>();
                foreach (var parent in parents)
                    values[parent.Name] = parent.Value;
                var settings = new List<SettingItem>(parents) { p.DependentItem };
                p.DependentItem.Visible = condition(values, p.DependentItem, settings);
                return true;
            };
        }
    }
}
