namespace TradingPlatform.BusinessLayer;

/// <summary>Trades merged into one item where they follow each other within TimeDelay.</summary>
public partial class HistoryAggregationTickLastAggregated : HistoryAggregation
{
    public TimeSpan TimeDelay { get; set; }

    public HistoryAggregationTickLastAggregated(HistoryType historyType = HistoryType.Last)
        : base(historyType)
    {
    }
}
