namespace TradingPlatform.BusinessLayer;

/// <summary>A tick history: every trade (Last) or every quote (Bid/Ask) as it came.</summary>
public partial class HistoryAggregationTick : HistoryAggregation
{
    public HistoryAggregationTick(HistoryType historyType)
        : base(historyType)
    { }
}
