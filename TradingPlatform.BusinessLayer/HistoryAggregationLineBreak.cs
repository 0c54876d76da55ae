namespace TradingPlatform.BusinessLayer;

/// <summary>Line-break bars from bars of Period; a reversal must break the extreme of the last LineBreak lines.</summary>
public partial class HistoryAggregationLineBreak : HistoryAggregationTime
{
    /// <summary>The kind as the time frame screen lists it.</summary>
    public override string Title => "Line Break";

    public int LineBreak { get; }

    public HistoryAggregationLineBreak(Period period, HistoryType historyType, int lineBreak)
        : base(period, historyType)
    {
        this.LineBreak = lineBreak;
    }
}
