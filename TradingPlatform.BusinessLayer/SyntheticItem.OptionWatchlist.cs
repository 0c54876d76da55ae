namespace TradingPlatform.BusinessLayer;

public partial class SyntheticItem
{
    /// <summary>The comment the leg's trades carry (046's option watchlist: the leg's paper request id, by which its
    /// fills are matched back to the leg).</summary>
    public string TradeComment { get; set; }
}
