// The RangeBars processor's direction of a range break, written from its callers.
namespace HistoryProcessorRangeBars;

internal enum EAggregationDirection
{
    None,
    Aggregation_Up,
    Aggregation_Down,
}
