namespace TradingPlatform.BusinessLayer;

/// <summary>Shows the dependent setting only while the parent's value is one of the given values.</summary>
public partial class SettingItemRelationVisibility : SettingItemRelation
{
    public SettingItemRelationVisibility(string parentName, object value)
        : this(parentName, new[] { value })
    { }

    public SettingItemRelationVisibility(string parentName, params object[] values)
        : base(new Dictionary<string, IEnumerable<object>> { [parentName] = values ?? Array.Empty<object>() })
    {
        this.RelationDelegate = p =>
        {
            p.DependentItem.Visible = this.Matches(parentName, p.ChangedItem.Value) != this.IsInverse;
            return true;
        };
    }
}
