namespace TradingPlatform.BusinessLayer;

public partial class HistoryItemTick
{
    /// <summary>Which way the bid and the ask moved from the quote before.</summary>
    public TickDirection BidTickDirection { get; set; }
    public TickDirection AskTickDirection { get; set; }
}
