namespace TradingPlatform.BusinessLayer;

/// <summary>Bars that close when their buy/sell volume delta reaches DeltaValue.</summary>
public partial class HistoryAggregationDeltaBars : HistoryAggregation
{
    public int DeltaValue { get; }

    public HistoryAggregationDeltaBars(int deltaValue, HistoryType historyType = HistoryType.Last)
        : base(historyType)
    {
        this.DeltaValue = deltaValue;
    }
}
