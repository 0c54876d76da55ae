namespace TradingPlatform.BusinessLayer;

/// <summary>Bars of a fixed high-low range of RangeBars ticks each.</summary>
public partial class HistoryAggregationRangeBars : HistoryAggregation
{
    public int RangeBars { get; }

    public HistoryAggregationRangeBars(int rangeBars, HistoryType historyType)
        : base(historyType)
    {
        this.RangeBars = rangeBars;
    }
}
