namespace TradingPlatform.BusinessLayer;

/// <summary>Kagi lines from bars of Period; a line turns after a move of Reversal ticks against it.</summary>
public partial class HistoryAggregationKagi : HistoryAggregationTime
{
    public int Reversal { get; }

    public HistoryAggregationKagi(Period period, HistoryType historyType, int ticksCount)
        : base(period, historyType)
    {
        this.Reversal = ticksCount;
    }
}
