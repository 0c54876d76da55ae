namespace TradingPlatform.BusinessLayer;

/// <summary>
/// A dependency of one setting on others: the parents' names (with the values that matter) and the delegate that
/// updates the dependent setting when a parent's value is known or changes.
/// </summary>
public partial class SettingItemRelation
{
    public Dictionary<string, IEnumerable<object>> Dependencies { get; }

    public SettingItemRelationDelegate RelationDelegate { get; set; }

    public SettingItemRelation(Dictionary<string, IEnumerable<object>> dependencies, SettingItemRelationDelegate relationDelegate = null)
    {
        this.Dependencies = dependencies ?? new Dictionary<string, IEnumerable<object>>();
        this.RelationDelegate = relationDelegate;
    }

    /// <summary>Names of the settings this relation reads.</summary>
    public virtual IEnumerable<string> ParentNames => this.Dependencies.Keys;

    /// <summary>Applies the relation to the dependent setting for each parent found in the list.</summary>
    public virtual bool Apply(SettingItem dependentItem, IEnumerable<SettingItem> items, bool isPopulating = false)
    {
        bool handled = false;
        foreach (var parentName in this.Dependencies.Keys)
        {
            var parent = items.GetItemByName(parentName);
            if (parent == null || this.RelationDelegate == null)
                continue;

            handled |= this.RelationDelegate(new SettingItemRelationParameters
            {
                ChangedItem = parent,
                DependentItem = dependentItem,
                IsPopulating = isPopulating,
                RelationValuesByParentItem = this.Dependencies.Where(d => items.GetItemByName(d.Key) != null).ToDictionary(d => items.GetItemByName(d.Key), d => d.Value)
            });
        }
        return handled;
    }

    /// <summary>Whether a parent's value is one of the values the relation names (a SelectItem stands for its value).</summary>
    protected bool Matches(string parentName, object parentValue)
    {
        if (!this.Dependencies.TryGetValue(parentName, out var values) || values == null)
            return false;

        object raw = parentValue is SelectItem selected ? selected.Value : parentValue;
        foreach (var value in values)
        {
            object expected = value is SelectItem item ? item.Value : value;
            if (Equals(raw, expected) || Equals(parentValue, value))
                return true;
            if (raw != null && expected != null && raw.GetType() != expected.GetType() && IsNumber(raw) && IsNumber(expected)
                && Convert.ToDouble(raw) == Convert.ToDouble(expected))
                return true;
        }
        return false;
    }

    private static bool IsNumber(object value) => value is int or long or double or float or decimal or short or byte || value.GetType().IsEnum;
}
