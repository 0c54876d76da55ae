namespace TradingPlatform.BusinessLayer;

/// <summary>A history of order-book level updates as they came.</summary>
public partial class HistoryAggregationLevel2 : HistoryAggregation
{
    public HistoryAggregationLevel2()
        : base(HistoryType.BidAsk)
    { }
}
