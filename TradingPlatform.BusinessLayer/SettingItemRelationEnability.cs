namespace TradingPlatform.BusinessLayer;

/// <summary>Lets the dependent setting be edited only while the parent's value is one of the given values.</summary>
public partial class SettingItemRelationEnability : SettingItemRelation
{
    public SettingItemRelationEnability(string parentName, params object[] values)
        : base(new Dictionary<string, IEnumerable<object>> { [parentName] = values ?? Array.Empty<object>() })
    {
        this.RelationDelegate = p =>
        {
            p.DependentItem.Enabled = this.Matches(parentName, p.ChangedItem.Value);
            return true;
        };
    }
}
