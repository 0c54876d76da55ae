namespace TradingPlatform.BusinessLayer;

/// <summary>Bars of a fixed number of price changes each.</summary>
public partial class HistoryAggregationPriceChangesCountBars : HistoryAggregation
{
    public int PriceChangesCount { get; }

    public HistoryAggregationPriceChangesCountBars(int priceChangesCount, HistoryType historyType)
        : base(historyType)
    {
        this.PriceChangesCount = priceChangesCount;
    }
}
