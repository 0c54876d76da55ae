namespace TradingPlatform.BusinessLayer;

/// <summary>How a history is built: from which price stream and into what kind of items.</summary>
public abstract partial class HistoryAggregation
{
    public HistoryType HistoryType { get; protected set; }

    protected HistoryAggregation(HistoryType historyType)
    {
        this.HistoryType = historyType;
    }
}
