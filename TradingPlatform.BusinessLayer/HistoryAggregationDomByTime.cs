namespace TradingPlatform.BusinessLayer;

/// <summary>A history of order-book snapshots, one per period.</summary>
public partial class HistoryAggregationDomByTime : HistoryAggregation
{
    public Period Period { get; }

    public HistoryAggregationDomByTime(Period period)
        : base(HistoryType.BidAsk)
    {
        this.Period = period;
    }

    public override Period GetPeriod => this.Period;
}
