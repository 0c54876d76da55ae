namespace TradingPlatform.BusinessLayer;

public partial class Level2Quote
{
    /// <summary>The order's place in the queue of its price level (market-by-order books).</summary>
    public long Priority { get; set; }
}
