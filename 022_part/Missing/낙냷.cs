namespace 낙;

using BinanceAPI.Clients.Abstractions;
using BinanceAPI.Clients.Models.ApiLimits;
using BinanceAPI.Models.MarketData;

/// <summary>
/// Keeps one symbol's order book: a REST snapshot, then the stream's depth diffs applied on it in update-id order.
/// This is the spot rule (a diff is applied when it ends after the snapshot); 낗냬 adds the futures continuity rule.
/// A level with quantity 0 leaves the book.
/// </summary>
internal class 낙냷
{
    private readonly IBinanceMarketDataClient client;
    private readonly 낙낱 context;
    private readonly object locker = new();

    public 낙냷(IBinanceMarketDataClient client, 낙낱 context, 낙널 factory)
    {
        this.client = client;
        this.context = context;
        this.Factory = factory;
    }

    public 낙널 Factory { get; }

    /// <summary>Null until the snapshot is loaded, and again after a gap (the next diff then reloads it).</summary>
    public BinanceOrderBook OrderBook { get; set; }

    /// <summary>Loads the snapshot of the symbol's book, as deep as the settings ask (100 levels by default).</summary>
    public bool LoadSnapshot(string symbol, CancellationToken token)
    {
        var depth = this.context.Settings.OrderBookDepth > 0 ? this.context.Settings.OrderBookDepth : 100;
        var book = 낙내.낿(this.client.GetOrderBookAsync(symbol, depth, BinanceRequestPriority.Medium, token), out var error);
        if (error != null || book == null)
            return false;

        lock (this.locker)
            this.OrderBook = book;
        return true;
    }

    /// <summary>Applies a diff of the stream; a book lost on a gap is loaded anew first.</summary>
    public void Process(BinanceDiffDepth update, CancellationToken token)
    {
        if (this.OrderBook == null && !this.LoadSnapshot(update.Symbol, token))
            return;

        lock (this.locker)
            this.낿(update);
    }

    private protected virtual void 낿(BinanceDiffDepth update)
    {
        if (this.OrderBook == null || update.FinalUpdateId <= this.OrderBook.LastUpdateId)
            return;

        this.낭(update);
        this.OrderBook.LastUpdateId = update.FinalUpdateId;
    }

    /// <summary>Sets each level of the diff on its side of the book.</summary>
    private protected void 낭(BinanceDiffDepth update)
    {
        Apply(this.OrderBook.Bids, update.Bids);
        Apply(this.OrderBook.Asks, update.Asks);
    }

    private static void Apply(IDictionary<decimal, decimal> side, IDictionary<decimal, decimal> levels)
    {
        if (side == null || levels == null)
            return;

        foreach (var (price, quantity) in levels)
        {
            if (quantity == 0)
                side.Remove(price);
            else
                side[price] = quantity;
        }
    }
}
