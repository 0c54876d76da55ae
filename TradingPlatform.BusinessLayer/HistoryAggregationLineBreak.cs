namespace TradingPlatform.BusinessLayer;

/// <summary>Line-break bars from bars of Period; a reversal must break the extreme of the last LineBreak lines.</summary>
public partial class HistoryAggregationLineBreak : HistoryAggregationTime
{
    public int LineBreak { get; }

    public HistoryAggregationLineBreak(Period period, HistoryType historyType, int lineBreak)
        : base(period, historyType)
    {
        this.LineBreak = lineBreak;
    }
}
