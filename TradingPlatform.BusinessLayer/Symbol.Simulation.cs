namespace TradingPlatform.BusinessLayer;

public partial class Symbol
{
    private DepthOfMarket depthOfMarket;

    /// <summary>Time of the symbol's last quote.</summary>
    public DateTime QuoteDateTime => this.LastQuoteTime;

    /// <summary>The day's number of ticks (from the day bar).</summary>
    public long Ticks { get; internal set; }

    /// <summary>The day's number of trades (from the day bar).</summary>
    public long Trades { get; internal set; }

    /// <summary>The symbol's order book as its last depth-of-market quote gave it.</summary>
    public DepthOfMarket DepthOfMarket => this.depthOfMarket ??= new DepthOfMarket(this.Id);
}
