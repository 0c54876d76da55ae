namespace TradingPlatform.BusinessLayer;

/// <summary>A vendor's custom bars of BarsPeriodValue.</summary>
public partial class HistoryAggregationZalviVanBars : HistoryAggregation
{
    public int BarsPeriodValue { get; }

    public HistoryAggregationZalviVanBars(int barsPeriodValue, HistoryType historyType = HistoryType.Last)
        : base(historyType)
    {
        this.BarsPeriodValue = barsPeriodValue;
    }
}
