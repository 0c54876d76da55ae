namespace TradingPlatform.BusinessLayer;

/// <summary>
/// Records a symbol's live ticks for an import task (046's "Record real-time"): from the request's start time to its
/// end time it keeps the symbol's trades (a Last aggregation) or bid/ask quotes (other history types) as they arrive
/// and gives them as batches, one batch per <see cref="BatchPeriod"/>; after the end time it unsubscribes.
/// </summary>
public class HistoryDataSymbolProviderRealtime : IHistoryDataProvider, IDisposable
{
    /// <summary>How long one batch collects ticks before it is given.</summary>
    public static TimeSpan BatchPeriod { get; set; } = TimeSpan.FromSeconds(1);

    private readonly HistoryRequestParameters parameters;
    private readonly Symbol symbol;
    private readonly bool trades;
    private readonly List<IHistoryItem> buffer = new();
    private bool subscribed;
    private bool done;
    private DateTime batchFrom;

    public HistoryDataSymbolProviderRealtime(HistoryRequestParameters parameters)
    {
        this.parameters = parameters;
        this.symbol = parameters.Symbol;
        this.trades = parameters.Aggregation == null || parameters.Aggregation.HistoryType == HistoryType.Last;
        this.batchFrom = parameters.FromTime;
    }

    public bool AllDataAlreadyProvided => this.done;

    public string ProgressValue
    {
        get
        {
            var now = Core.Instance.TimeUtils.DateTimeUtcNow;
            double length = (this.parameters.ToTime - this.parameters.FromTime).Ticks;
            double part = length <= 0 || now >= this.parameters.ToTime ? 1 : now <= this.parameters.FromTime ? 0 : (now - this.parameters.FromTime).Ticks / length;
            return part.ToString("P0");
        }
    }

    public event Action<string> ProgressChanged;

    /// <summary>Waits for the start time, then for one batch period (or the end time), and gives the ticks kept meanwhile.</summary>
    public HistoryHolder GetHistory(CancellationToken cancellationToken)
    {
        if (this.done || this.symbol == null)
        {
            this.done = true;
            return null;
        }

        WaitUntil(this.parameters.FromTime, cancellationToken);
        this.Subscribe();

        var batchTo = Core.Instance.TimeUtils.DateTimeUtcNow + BatchPeriod;
        if (batchTo >= this.parameters.ToTime)
            batchTo = this.parameters.ToTime;
        WaitUntil(batchTo, cancellationToken);

        List<IHistoryItem> items;
        lock (this.buffer)
        {
            items = this.buffer.Where(i => i.TimeLeft >= this.batchFrom && i.TimeLeft <= batchTo).OrderBy(i => i.TimeLeft).ToList();
            this.buffer.Clear();
        }

        var request = new HistoryRequestParameters(this.parameters) { FromTime = this.batchFrom, ToTime = batchTo };
        this.batchFrom = batchTo;
        if (batchTo >= this.parameters.ToTime)
        {
            this.done = true;
            this.Unsubscribe();
        }

        this.ProgressChanged?.Invoke(this.ProgressValue);
        return items.Count == 0 ? null : new HistoryHolder(items, request);
    }

    private static void WaitUntil(DateTime utc, CancellationToken cancellationToken)
    {
        while (true)
        {
            var left = utc - Core.Instance.TimeUtils.DateTimeUtcNow;
            if (left <= TimeSpan.Zero)
                return;
            cancellationToken.WaitHandle.WaitOne(left < TimeSpan.FromMilliseconds(200) ? left : TimeSpan.FromMilliseconds(200));
            cancellationToken.ThrowIfCancellationRequested();
        }
    }

    private void Subscribe()
    {
        if (this.subscribed)
            return;
        this.subscribed = true;
        if (this.trades)
            this.symbol.NewLast += this.OnNewLast;
        else
            this.symbol.NewQuote += this.OnNewQuote;
    }

    private void Unsubscribe()
    {
        if (!this.subscribed)
            return;
        this.subscribed = false;
        if (this.trades)
            this.symbol.NewLast -= this.OnNewLast;
        else
            this.symbol.NewQuote -= this.OnNewQuote;
    }

    private void OnNewLast(Symbol symbol, Last last) => this.Keep(new HistoryItemLast(last));

    private void OnNewQuote(Symbol symbol, Quote quote) => this.Keep(new HistoryItemTick
    {
        Bid = quote.Bid,
        BidSize = quote.BidSize,
        Ask = quote.Ask,
        AskSize = quote.AskSize,
        TicksLeft = quote.Time.Ticks
    });

    private void Keep(IHistoryItem item)
    {
        if (item.TimeLeft < this.parameters.FromTime || item.TimeLeft > this.parameters.ToTime)
            return;
        lock (this.buffer)
            this.buffer.Add(item);
    }

    public void Dispose() => this.Unsubscribe();
}
