namespace TradingPlatform.BusinessLayer
{
    /// <summary>
    /// Whether the dependent setting is shown, given the parents' current values by name, the dependent setting and the
    /// settings at hand (the parents and the dependent one).
    /// </summary>
    public delegate bool SettingItemRelationCondition(IReadOnlyDictionary<string, object> relation, SettingItem settingItem, IList<SettingItem> settings);

    public partial class SettingItemRelation
    {
        /// <summary>
        /// A relation that shows the dependent setting while the condition holds (the TPO chart's settings); with
        /// <paramref name="showsItem"/> false it enables it instead. (The flag also keeps calls that pass null for the
        /// delegate, like <c>base(dependencies, null)</c>, on the delegate constructor.)
        /// </summary>
        public SettingItemRelation(Dictionary<string, IEnumerable<object>> dependencies, SettingItemRelationCondition condition, bool showsItem = true)
            : this(dependencies)
        {
            this.RelationDelegate = p =>
            {
                var parents = p.RelationValuesByParentItem.Keys.ToList();
                var values = new Dictionary<string, object>();
                foreach (var parent in parents)
                    values[parent.Name] = parent.Value;
                var settings = new List<SettingItem>(parents) { p.DependentItem };
                bool holds = condition(values, p.DependentItem, settings);
                if (showsItem)
                    p.DependentItem.Visible = holds;
                else
                    p.DependentItem.Enabled = holds;
                return true;
            };
        }
    }
}
