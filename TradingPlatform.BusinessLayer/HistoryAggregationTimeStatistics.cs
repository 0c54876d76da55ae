namespace TradingPlatform.BusinessLayer;

/// <summary>Bars of a period with their trade statistics (served from a data vendor's statistics).</summary>
public class HistoryAggregationTimeStatistics : HistoryAggregation
{
    public Period Period { get; }

    public HistoryAggregationTimeStatistics(Period period, HistoryType historyType = HistoryType.Last)
        : base(historyType)
    {
        this.Period = period;
    }

    public override Period GetPeriod => this.Period;
}
