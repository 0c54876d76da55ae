namespace TradingPlatform.BusinessLayer;

public partial class HistoryItemDom
{
    public HistoryItemDom() { }

    /// <summary>The history item of one DOM snapshot: its bid and ask levels and its time.</summary>
    public HistoryItemDom(DOMQuote quote)
    {
        this.Bids = quote.Bids.Select(q => new HistoryItemLevel2(q)).ToList();
        this.Asks = quote.Asks.Select(q => new HistoryItemLevel2(q)).ToList();
        this.TicksLeft = quote.Time.Ticks;
    }
}
