namespace TradingPlatform.BusinessLayer;

/// <summary>A history of time bars of one period.</summary>
public partial class HistoryAggregationTime : HistoryAggregation
{
    public Period Period { get; set; } // set: 046's time frame screen normalises a clone's period in place

    public HistoryAggregationTime(Period period, HistoryType historyType = HistoryType.Last)
        : base(historyType)
    {
        this.Period = period;
    }

    public override Period GetPeriod => this.Period;
}
