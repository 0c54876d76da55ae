namespace TradingPlatform.BusinessLayer;

/// <summary>Point-and-figure columns of boxes (BoxSize ticks each) built from bars of Period; a column turns after Reversal boxes against it.</summary>
public partial class HistoryAggregationPointsAndFigures : HistoryAggregationTime
{
    /// <summary>The kind as the time frame screen lists it.</summary>
    public override string Title => "Points & Figures";

    public int BoxSize { get; }
    public int Reversal { get; }
    public PointsAndFiguresStyle Style { get; }

    public HistoryAggregationPointsAndFigures(Period period, HistoryType historyType, int boxSize, int reversal, PointsAndFiguresStyle style)
        : base(period, historyType)
    {
        this.BoxSize = boxSize;
        this.Reversal = reversal;
        this.Style = style;
    }
}
