namespace TradingPlatform.BusinessLayer;

public abstract partial class HistoryAggregation
{
    /// <summary>The length of one item of this history (a tick period for tick histories).</summary>
    public virtual Period GetPeriod => Period.TICK1;
}
