namespace TradingPlatform.BusinessLayer;

/// <summary>A history of order-book snapshots, one per given number of level updates.</summary>
public partial class HistoryAggregationDomByUpdatesCount : HistoryAggregation
{
    /// <summary>How many level updates make one snapshot.</summary>
    public int TicksCount { get; }

    public HistoryAggregationDomByUpdatesCount(int ticksCount)
        : base(HistoryType.BidAsk)
    {
        this.TicksCount = ticksCount;
    }

    public override Period GetPeriod => new(BasePeriod.Tick, this.TicksCount);
}
