namespace TradingPlatform.BusinessLayer.History.Aggregations;

/// <summary>
/// How a VWAP is computed: from which base history (Aggregation) and price, cumulative or rolling over RollingPeriod bars,
/// with which deviation, restarted every Period (null: one range) in TimeZone (null: the platform's).
/// </summary>
public class HistoryAggregationVwapParameters
{
    public HistoryAggregation Aggregation { get; set; } = new HistoryAggregationTime(TradingPlatform.BusinessLayer.Period.MIN1);
    public VwapDataType DataType { get; set; } = VwapDataType.VolumeBased;
    public VwapCalculationType VwapCalculationType { get; set; }
    public VwapStdCalculationType StdCalculationType { get; set; }
    public VwapPriceType PriceType { get; set; }
    public int? RollingPeriod { get; set; }
    public Period? Period { get; set; }
    public TimeZone TimeZone { get; set; }
}
