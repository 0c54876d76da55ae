namespace TradingPlatform.BusinessLayer;

/// <summary>DOM snapshots taken every Period (or every N updates for a tick period), each cut to PriceLevelsLimit levels a side (0: all).</summary>
public partial class HistoryAggregationDomAggregated : HistoryAggregation
{
    public Period Period { get; }
    public int PriceLevelsLimit { get; set; }

    public HistoryAggregationDomAggregated(Period period, int priceLevelsLimit = 0)
        : base(HistoryType.DOM_Quote)
    {
        this.Period = period;
        this.PriceLevelsLimit = priceLevelsLimit;
    }

    public override Period GetPeriod => this.Period;
}
