namespace TradingPlatform.BusinessLayer
{
    // The chart's power trades ask the book for its first levels.
    public partial class GetDepthOfMarketParameters
    {
        public GetLevel2ItemsParameters GetLevel2ItemsParameters { get; set; }
    }

    /// <summary>Which levels of the book are asked for: how they are aggregated and how many from the best price (0: all).</summary>
    public partial class GetLevel2ItemsParameters
    {
        public AggregateMethod AggregateMethod { get; set; }

        public int LevelsCount { get; set; }
    }

    /// <summary>How the book's levels are aggregated: none (by price level, as the book holds them).</summary>
    public enum AggregateMethod
    {
        None,
        ByPriceLVL = None,
        // the DOM surface's book provider: grouped by a price step, or by a step of ticks (CustomTickSize is the step in price either way)
        PriceBased,
        TickBased,
        ByPrice = PriceBased, // 046's order flow surface renderer
        Exact = None, // the DOM ladder model: the book's own price levels
    }

    public partial class DepthOfMarket
    {
        /// <summary>The first <paramref name="count"/> levels of each side (0 or less: all).</summary>
        private static DepthOfMarketAggregatedCollections TakeLevels(DepthOfMarketAggregatedCollections collections, int count)
        {
            if (count <= 0 || collections == null)
                return collections;
            if (collections.Asks.Length > count)
                collections.Asks = collections.Asks[..count];
            if (collections.Bids.Length > count)
                collections.Bids = collections.Bids[..count];
            return collections;
        }
    }
}
