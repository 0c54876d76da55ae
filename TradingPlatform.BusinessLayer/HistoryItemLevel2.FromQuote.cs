namespace TradingPlatform.BusinessLayer;

public partial class HistoryItemLevel2
{
    public HistoryItemLevel2() { }

    /// <summary>The history item of one level-2 quote: its side, id, price, size, closed flag and time.</summary>
    public HistoryItemLevel2(Level2Quote quote)
    {
        this.PriceType = quote.PriceType;
        this.Id = quote.Id;
        this.Price = quote.Price;
        this.Size = quote.Size;
        this.Closed = quote.Closed;
        this.TicksLeft = quote.Time.Ticks;
    }
}
