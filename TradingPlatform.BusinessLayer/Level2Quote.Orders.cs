namespace TradingPlatform.BusinessLayer;

public partial class Level2Quote
{
    /// <summary>The number of orders at this level, where the feed gives it.</summary>
    public int NumberOrders { get; set; }
}
