namespace TradingPlatform.BusinessLayer;

public partial class HistoryAggregationTime
{
    /// <summary>The name under which HistoryMetadata.AllowedAggregations lists this aggregation.</summary>
    public const string StaticName = HistoryAggregationIds.Time;

    /// <summary>The same name, as 044 calls it.</summary>
    public const string AGGREGATION_NAME = StaticName;
}
