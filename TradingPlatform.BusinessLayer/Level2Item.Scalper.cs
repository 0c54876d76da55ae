namespace TradingPlatform.BusinessLayer;

/// <summary>
/// A price level's market maker, as the market-depth ladder shows it (MDDataModel): the quote's id when one quote makes
/// the level (null when several are summed); its time is <see cref="QuoteTime"/>.
/// </summary>
public partial class Level2Item
{
    public string MMID { get; set; }
}

/// <summary>
/// A level's running order count and money from the best price (beside <see cref="Cumulative"/>), its number of orders
/// and the quotes it sums, as the DOM ladder asks them (GetLevel2ItemsParameters.CalculateCumulative).
/// </summary>
public partial class Level2Item
{
    public int NumberOrders { get; set; }
    public double CumulativeCount { get; set; }
    public double CumulativeMoney { get; set; }
    public Level2Item[] DetailedLevels { get; set; }
}

public partial class DepthOfMarket
{
    /// <summary>Fills each side's cumulative order count and money from the best price down (the sizes and imbalance: ApplyCumulativeAndImbalance).</summary>
    private static DepthOfMarketAggregatedCollections Cumulate(DepthOfMarketAggregatedCollections book, GetDepthOfMarketParameters parameters)
    {
        if (parameters?.GetLevel2ItemsParameters?.CalculateCumulative == true)
            foreach (var side in new[] { book.Asks, book.Bids })
            {
                double count = 0, money = 0;
                foreach (var level in side)
                {
                    level.CumulativeCount = count += level.NumberOrders;
                    level.CumulativeMoney = money += level.Size * level.Price;
                }
            }
        return book;
    }
}

public partial class GetLevel2ItemsParameters
{
    /// <summary>The implied book to merge in (the DOM ladder; the books of the build have no implied part).</summary>
    public ImplicitOrderBookType ImplicitOrderBookType { get; set; }

    /// <summary>Whether market-by-order items are asked (the books of the build hold price levels only).</summary>
    public bool GetMBOItems { get; set; }
}
