namespace TradingPlatform.BusinessLayer;

/// <summary>Builds the items of one history request (its aggregation) from source history of a finer aggregation.</summary>
public abstract partial class HistoryProcessor
{
    /// <summary>The request this processor builds history for (set by Initialize).</summary>
    public HistoryRequestParameters HistoryRequestParameters { get; private set; }

    public virtual void Initialize(HistoryRequestParameters historyRequestParameters)
    {
        this.HistoryRequestParameters = historyRequestParameters;
    }

    /// <summary>The items of this processor's aggregation made from the holder's history (of the holder's request's aggregation).</summary>
    public abstract IList<IHistoryItem> AggregateHistory(HistoryHolder historyHolder);
}
