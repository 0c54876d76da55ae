namespace TradingPlatform.BusinessLayer;

/// <summary>Names a vendor lists in <see cref="HistoryMetadata.AllowedAggregations"/> beside the aggregation type names.</summary>
public static class HistoryMetadataConstants
{
    /// <summary>The vendor cuts bars at its session boundaries itself.</summary>
    public const string SessionBoundaryAggregation = nameof(SessionBoundaryAggregation);
}
