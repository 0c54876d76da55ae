namespace TradingPlatform.BusinessLayer;

/// <summary>Trades merged into one item where they follow each other within TimeDelay.</summary>
public partial class HistoryAggregationTickLastAggregated : HistoryAggregation
{
    /// <summary>The kind as the time frame screen lists it.</summary>
    public override string Title => "Aggregated ticks (Last)";

    public TimeSpan TimeDelay { get; set; }

    public HistoryAggregationTickLastAggregated(HistoryType historyType = HistoryType.Last)
        : base(historyType)
    {
    }
}
