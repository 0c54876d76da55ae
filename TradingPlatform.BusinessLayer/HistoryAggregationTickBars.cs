namespace TradingPlatform.BusinessLayer;

/// <summary>A history of bars of a fixed number of ticks each.</summary>
public partial class HistoryAggregationTickBars : HistoryAggregation
{
    /// <summary>How many ticks make one bar.</summary>
    public int TicksCount { get; }

    public HistoryAggregationTickBars(int ticksCount, HistoryType historyType = HistoryType.Last)
        : base(historyType)
    {
        this.TicksCount = ticksCount;
    }

    public override Period GetPeriod => new(BasePeriod.Tick, this.TicksCount);
}
