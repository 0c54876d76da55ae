namespace TradingPlatform.BusinessLayer;

/// <summary>Bars of a period with their volume by price (served from a data vendor's volume analysis).</summary>
public class HistoryAggregationVolumeProfile : HistoryAggregation
{
    public Period Period { get; }

    public HistoryAggregationVolumeProfile(Period period, HistoryType historyType = HistoryType.Last)
        : base(historyType)
    {
        this.Period = period;
    }

    public override Period GetPeriod => this.Period;
}
