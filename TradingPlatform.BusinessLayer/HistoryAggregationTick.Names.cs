namespace TradingPlatform.BusinessLayer;

public partial class HistoryAggregationTick
{
    /// <summary>The name under which HistoryMetadata.AllowedAggregations lists this aggregation.</summary>
    public const string StaticName = HistoryAggregationIds.Tick;
}
