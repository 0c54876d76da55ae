namespace TradingPlatform.BusinessLayer;

public partial class HistoryItemLevel2
{
    /// <summary>A copy of a level: its side, id, price, size, closed flag and time.</summary>
    public HistoryItemLevel2(HistoryItemLevel2 other)
    {
        this.PriceType = other.PriceType;
        this.Id = other.Id;
        this.Price = other.Price;
        this.Size = other.Size;
        this.Closed = other.Closed;
        this.TicksLeft = other.TicksLeft;
    }
}
