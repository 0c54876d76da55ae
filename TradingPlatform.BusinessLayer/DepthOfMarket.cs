namespace TradingPlatform.BusinessLayer;

/// <summary>A symbol's order book: the levels of its last depth-of-market quote.</summary>
public partial class DepthOfMarket
{
    private readonly object locker = new();
    private readonly string symbolId;
    private DOMQuote last;

    public DepthOfMarket(string symbolId)
    {
        this.symbolId = symbolId;
    }

    internal void Update(DOMQuote dom)
    {
        lock (this.locker)
            this.last = dom;
    }

    /// <summary>The book as a depth-of-market quote (a copy of its level lists; empty where no book came yet).</summary>
    public DOMQuote BuildMessage()
    {
        lock (this.locker)
        {
            if (this.last == null)
                return new DOMQuote(this.symbolId, default);

            return new DOMQuote(this.symbolId, this.last.Time)
            {
                Asks = this.last.Asks?.ToList() ?? new List<Level2Quote>(),
                Bids = this.last.Bids?.ToList() ?? new List<Level2Quote>()
            };
        }
    }
}
