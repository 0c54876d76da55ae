namespace TradingPlatform.BusinessLayer;

public partial class DepthOfMarket
{
    /// <summary>
    /// The book by price level: the last depth-of-market quote's asks (lowest price first) and bids (highest first),
    /// sizes of one price summed, closed and empty levels left out.
    /// </summary>
    public DepthOfMarketAggregatedCollections GetDepthOfMarketAggregatedCollections()
    {
        var book = this.BuildMessage();
        return new DepthOfMarketAggregatedCollections
        {
            Asks = Aggregate(book.Asks).OrderBy(l => l.Price).ToArray(),
            Bids = Aggregate(book.Bids).OrderByDescending(l => l.Price).ToArray()
        };
    }

    private static IEnumerable<Level2Item> Aggregate(IEnumerable<Level2Quote> levels)
        => (levels ?? Enumerable.Empty<Level2Quote>())
            .Where(l => !l.Closed && !double.IsNaN(l.Price))
            .GroupBy(l => l.Price)
            .Select(g => new Level2Item { Price = g.Key, Size = g.Sum(l => l.Size), QuoteTime = g.Max(l => l.Time), MMID = g.Count() == 1 ? g.First().Id : null, NumberOrders = g.Count() })
            .Where(l => l.Size > 0);
}
