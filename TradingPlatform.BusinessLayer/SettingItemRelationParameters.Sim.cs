namespace TradingPlatform.BusinessLayer;

public partial class SettingItemRelationParameters
{
    /// <summary>Each parent setting the relation found in the list, with the values it names for it (007's simulation
    /// controls read all parents at once).</summary>
    public Dictionary<SettingItem, IEnumerable<object>> RelationValuesByParentItem { get; set; } = new();
}
