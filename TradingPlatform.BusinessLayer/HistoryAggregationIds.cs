namespace TradingPlatform.BusinessLayer;

/// <summary>The names under which a vendor's <see cref="HistoryMetadata.AllowedAggregations"/> lists the aggregations (their type names).</summary>
public static class HistoryAggregationIds
{
    public const string Tick = nameof(HistoryAggregationTick);
    public const string Time = nameof(HistoryAggregationTime);
}
