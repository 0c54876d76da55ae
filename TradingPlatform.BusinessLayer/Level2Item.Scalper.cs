namespace TradingPlatform.BusinessLayer;

/// <summary>
/// A price level's time and market maker, as the market-depth ladder shows them (MDDataModel): the time of the level's
/// latest quote, and the quote's id when one quote makes the level (null when several are summed).
/// </summary>
public partial class Level2Item
{
    public DateTime QuoteTime { get; set; }

    public string MMID { get; set; }
}

/// <summary>
/// A level's running values from the best price, its number of orders and the quotes it sums, as the DOM ladder asks
/// them (GetLevel2ItemsParameters.CalculateCumulative, GetDepthOfMarketParameters.CalculateImbalancePercent).
/// </summary>
public partial class Level2Item
{
    public int NumberOrders { get; set; }
    public double Cumulative { get; set; }
    public double CumulativeCount { get; set; }
    public double CumulativeMoney { get; set; }
    public double ImbalancePercent { get; set; }
    public Level2Item[] DetailedLevels { get; set; }
}

public partial class DepthOfMarket
{
    /// <summary>
    /// Fills each side's cumulative size, order count and money from the best price down, and each level's imbalance:
    /// its size against the size of the other side's level at the same depth, in percent (-100..100).
    /// </summary>
    private static DepthOfMarketAggregatedCollections Cumulate(DepthOfMarketAggregatedCollections book, GetDepthOfMarketParameters parameters)
    {
        if (parameters?.GetLevel2ItemsParameters?.CalculateCumulative == true)
            foreach (var side in new[] { book.Asks, book.Bids })
            {
                double size = 0, count = 0, money = 0;
                foreach (var level in side)
                {
                    level.Cumulative = size += level.Size;
                    level.CumulativeCount = count += level.NumberOrders;
                    level.CumulativeMoney = money += level.Size * level.Price;
                }
            }
        if (parameters?.CalculateImbalancePercent == true)
            for (int i = 0; i < Math.Max(book.Asks.Length, book.Bids.Length); i++)
            {
                double ask = i < book.Asks.Length ? book.Asks[i].Size : 0, bid = i < book.Bids.Length ? book.Bids[i].Size : 0;
                double total = ask + bid;
                if (total <= 0)
                    continue;
                if (i < book.Asks.Length) book.Asks[i].ImbalancePercent = (ask - bid) / total * 100;
                if (i < book.Bids.Length) book.Bids[i].ImbalancePercent = (bid - ask) / total * 100;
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
