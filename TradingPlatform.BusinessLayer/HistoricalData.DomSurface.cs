namespace TradingPlatform.BusinessLayer;

/// <summary>
/// A history that grows live through a history processor (the DOM surface's history): made from a request, it
/// starts empty; Reload makes the processor (CreateHistoryProcessor), joins its new items (AddNewItem) and follows the
/// symbol's quotes and trades (SubscribeSymbol) into it (ProcessQuote/ProcessLast).
/// </summary>
public partial class HistoricalData
{
    private IHistoryProcessor historyProcessor;
    private bool isSymbolSubscribed;

    /// <summary>The request this history was made for.</summary>
    public HistoryRequestParameters Parameters { get; }

    /// <summary>The lock of the items (a subclass locks its own lists with it).</summary>
    protected object itemsLocker => this.items;

    protected HistoricalData(HistoryRequestParameters parameters)
        : this(parameters?.Symbol, parameters, Array.Empty<IHistoryItem>())
    {
        this.Parameters = parameters;
    }

    /// <summary>Starts the history afresh: drops its items, makes a new processor and follows the symbol into it.</summary>
    protected void Reload()
    {
        this.StopLive();
        lock (this.items)
            this.items.Clear();

        this.historyProcessor = this.CreateHistoryProcessor();
        if (this.historyProcessor != null)
        {
            this.historyProcessor.NewHistoryItem += this.HistoryProcessorOnNewHistoryItem;
            this.historyProcessor.HistoryItemUpdated += this.HistoryProcessorOnHistoryItemUpdated;
        }

        this.SubscribeSymbol();
        this.isSymbolSubscribed = true;
    }

    /// <summary>The processor that turns the live quotes into items (none by default).</summary>
    protected virtual IHistoryProcessor CreateHistoryProcessor() => null;

    protected virtual void SubscribeSymbol()
    {
        if (this.Symbol == null)
            return;
        this.Symbol.NewQuote += this.Symbol_NewQuote;
        this.Symbol.NewLast += this.Symbol_NewLast;
    }

    protected virtual void UnSubscribeSymbol()
    {
        if (this.Symbol == null)
            return;
        this.Symbol.NewQuote -= this.Symbol_NewQuote;
        this.Symbol.NewLast -= this.Symbol_NewLast;
    }

    protected void Symbol_NewQuote(Symbol symbol, Quote quote) => this.ProcessQuote(quote);

    protected void Symbol_NewLast(Symbol symbol, Last last) => this.ProcessLast(last);

    protected virtual void ProcessQuote(Quote quote) => this.historyProcessor?.ProcessQuote(quote);

    protected virtual void ProcessLast(Last last) => this.historyProcessor?.ProcessQuote(last);

    /// <summary>Adds the item at the end, raises NewHistoryItem and, if asked, updates the indicators.</summary>
    protected virtual void AddNewItem(IHistoryItem historyItem, bool updateIndicators = true, HistoryEventArgs e = null)
    {
        lock (this.items)
            this.items.Add(historyItem);
        this.NewHistoryItem?.Invoke(this, e ?? new HistoryEventArgs(historyItem));
        if (updateIndicators)
            this.UpdateIndicators(UpdateReason.NewBar);
    }

    /// <summary>Removes the count oldest items.</summary>
    protected void CutItems(int count)
    {
        lock (this.items)
            this.items.RemoveRange(0, Math.Min(Math.Max(count, 0), this.items.Count));
    }

    /// <summary>Inserts items at the index (0: before the oldest).</summary>
    protected void InsertRange(int index, IEnumerable<IHistoryItem> historyItems)
    {
        lock (this.items)
            this.items.InsertRange(index, historyItems);
    }

    private void HistoryProcessorOnNewHistoryItem(object sender, HistoryEventArgs e) => this.AddNewItem(e.HistoryItem, true, e);

    private void HistoryProcessorOnHistoryItemUpdated(object sender, HistoryEventArgs e)
    {
        this.HistoryItemUpdated?.Invoke(this, e);
        this.UpdateIndicators(UpdateReason.NewTick);
    }

    /// <summary>Stops following the symbol and drops the processor (Reload, Dispose).</summary>
    private void StopLive()
    {
        if (this.isSymbolSubscribed)
        {
            this.isSymbolSubscribed = false;
            this.UnSubscribeSymbol();
        }

        if (this.historyProcessor != null)
        {
            this.historyProcessor.NewHistoryItem -= this.HistoryProcessorOnNewHistoryItem;
            this.historyProcessor.HistoryItemUpdated -= this.HistoryProcessorOnHistoryItemUpdated;
            this.historyProcessor.Dispose();
            this.historyProcessor = null;
        }
    }
}
