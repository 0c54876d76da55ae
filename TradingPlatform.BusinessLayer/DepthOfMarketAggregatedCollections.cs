namespace TradingPlatform.BusinessLayer;

/// <summary>A symbol's book by price level (see DepthOfMarket.GetDepthOfMarketAggregatedCollections).</summary>
public class DepthOfMarketAggregatedCollections
{
    public Level2Item[] Asks { get; set; } = Array.Empty<Level2Item>();
    public Level2Item[] Bids { get; set; } = Array.Empty<Level2Item>();
}
