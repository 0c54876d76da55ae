namespace TradingPlatform.BusinessLayer
{
    // The DOM surface's processor asks the book for a number of levels, grouped by a custom tick size.
    public partial class GetLevel2ItemsParameters
    {
        /// <summary>A step to group the levels by (NaN: the book's own price levels).</summary>
        public double CustomTickSize { get; set; } = double.NaN;

        /// <summary>Fill each level's <see cref="Level2Item.Cumulative"/> (the DOM surface's book panel asks for it).</summary>
        public bool CalculateCumulative { get; set; }
    }

    public partial class GetDepthOfMarketParameters
    {
        /// <summary>Fill each level's <see cref="Level2Item.Cumulative"/> and <see cref="Level2Item.ImbalancePercent"/>.</summary>
        public bool CalculateImbalancePercent { get; set; }
    }

    public partial class DepthOfMarket
    {
        /// <summary>
        /// The levels grouped by a step of <paramref name="tickSize"/>: a bid into the step at or below its price, an
        /// ask into the step at or above it, the sizes added (e.g. step 0.5: bids 100.2 and 100.4 become 100.0). NaN or
        /// a step of 0 or less leaves the levels as they are.
        /// </summary>
        private static DepthOfMarketAggregatedCollections ApplyCustomTickSize(DepthOfMarketAggregatedCollections collections, double tickSize)
        {
            if (collections == null || double.IsNaN(tickSize) || tickSize <= 0)
                return collections;

            static Level2Item[] Group(Level2Item[] levels, Func<double, double> round) => levels
                .GroupBy(l => Math.Round(round(l.Price), 10))
                .Select(g => new Level2Item { Price = g.Key, Size = g.Sum(l => l.Size), NumberOrders = g.Sum(l => l.NumberOrders), QuoteTime = g.Max(l => l.QuoteTime), MMID = g.Count() == 1 ? g.First().MMID : null, DetailedLevels = g.Count() > 1 ? g.ToArray() : null })
                .ToArray();

            collections.Bids = Group(collections.Bids, p => Math.Floor(p / tickSize + 1e-9) * tickSize).OrderByDescending(l => l.Price).ToArray();
            collections.Asks = Group(collections.Asks, p => Math.Ceiling(p / tickSize - 1e-9) * tickSize).OrderBy(l => l.Price).ToArray();
            return collections;
        }
    }
}
