namespace TradingPlatform.BusinessLayer;

/// <summary>A vendor's custom bars of BarsPeriodValue.</summary>
public partial class HistoryAggregationZalviVanBars : HistoryAggregation
{
    /// <summary>The kind as the time frame screen lists it.</summary>
    public override string Title => "Zalvivan bars";

    public int BarsPeriodValue { get; }

    public HistoryAggregationZalviVanBars(int barsPeriodValue, HistoryType historyType = HistoryType.Last)
        : base(historyType)
    {
        this.BarsPeriodValue = barsPeriodValue;
    }
}
