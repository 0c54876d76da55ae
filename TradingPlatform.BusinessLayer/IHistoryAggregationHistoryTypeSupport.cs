namespace TradingPlatform.BusinessLayer;

/// <summary>An aggregation whose price stream (history type) can be changed after it is made (the chart
/// model switches it to one the symbol's history metadata allows).</summary>
public interface IHistoryAggregationHistoryTypeSupport
{
    HistoryType HistoryType { get; set; }
}
