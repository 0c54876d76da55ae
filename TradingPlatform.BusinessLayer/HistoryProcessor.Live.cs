namespace TradingPlatform.BusinessLayer;

public delegate void HistoryEventHandler(object sender, HistoryEventArgs e);

/// <summary>The live side of a history processor: quotes in, new or updated items out by events.</summary>
public abstract partial class HistoryProcessor : IHistoryProcessor
{
    /// <summary>Raised when the processor begins a new item.</summary>
    public event HistoryEventHandler NewHistoryItem;

    /// <summary>Raised when the processor changes its last item.</summary>
    public event HistoryEventHandler HistoryItemUpdated;

    /// <summary>The live quotes the processor needs; null where it needs none.</summary>
    public virtual SubscribeQuoteType? GetSubscribeQuoteType => null;

    /// <summary>Turns one live quote into new/updated items.</summary>
    public virtual void ProcessQuote(MessageQuote messageQuote) { }

    /// <summary>Text of the time left to the current bar's end, where the aggregation has one.</summary>
    public virtual string GetTimeToNextBar() => null;

    /// <summary>Widens or moves the request's borders to what the processor needs for its source history.</summary>
    public virtual void CorrectHistoryRequestBorders(HistoryRequestParameters historyRequestParameters) { }

    public virtual void Dispose()
    {
        this.NewHistoryItem = null;
        this.HistoryItemUpdated = null;
    }

    protected virtual void OnNewHistoryItem(HistoryEventArgs e) => this.NewHistoryItem?.Invoke(this, e);

    protected virtual void OnHistoryItemUpdated(HistoryEventArgs e) => this.HistoryItemUpdated?.Invoke(this, e);

    /// <summary>Whether the processor starts its bars afresh when a new day opens.</summary>
    protected bool IsResetOnDayOpeningAllowed { get; set; }

    /// <summary>True where resetting on a new day is allowed and the two times (DateTime ticks, UTC) fall on different days.</summary>
    protected bool IsResetRequired(long previousTicks, long currentTicks) =>
        this.IsResetOnDayOpeningAllowed && new DateTime(previousTicks).Date != new DateTime(currentTicks).Date;
}
