namespace TradingPlatform.BusinessLayer;

public partial class SettingItemRelation
{
    /// <summary>How the relation's parents combine (041's vendor state sets it on a plain relation; its delegate reads the parents).</summary>
    public MultipleRelationCondition MultipleRelationCondition { get; set; } = MultipleRelationCondition.And;
}
