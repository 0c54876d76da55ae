namespace TradingPlatform.BusinessLayer;

public partial class Quote
{
    /// <summary>Which way the bid last moved, where the vendor says (as a trade's TickDirection).</summary>
    public TickDirection BidTickDirection { get; set; }

    /// <summary>Which way the ask last moved, where the vendor says.</summary>
    public TickDirection AskTickDirection { get; set; }
}
