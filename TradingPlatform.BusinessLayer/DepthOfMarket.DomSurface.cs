namespace TradingPlatform.BusinessLayer;

public partial class DepthOfMarket
{
    /// <summary>
    /// Fills the levels' cumulative sizes (running sums from the best price outward) when asked for, and their imbalance
    /// percent (a side's cumulative size at a depth against both sides' at that depth), which needs the cumulative sizes.
    /// </summary>
    private static DepthOfMarketAggregatedCollections ApplyCumulativeAndImbalance(DepthOfMarketAggregatedCollections collections, GetDepthOfMarketParameters parameters)
    {
        if (collections == null || parameters == null)
            return collections;

        bool imbalance = parameters.CalculateImbalancePercent;
        if (!imbalance && parameters.GetLevel2ItemsParameters?.CalculateCumulative != true)
            return collections;

        double[] asks = Accumulate(collections.Asks);
        double[] bids = Accumulate(collections.Bids);

        if (imbalance)
        {
            SetImbalance(collections.Asks, asks, bids);
            SetImbalance(collections.Bids, bids, asks);
        }

        return collections;
    }

    private static double[] Accumulate(Level2Item[] levels)
    {
        var sums = new double[levels.Length];
        double sum = 0;
        for (int i = 0; i < levels.Length; i++)
        {
            sum += levels[i].Size;
            levels[i].Cumulative = sums[i] = sum;
        }
        return sums;
    }

    private static void SetImbalance(Level2Item[] levels, double[] own, double[] other)
    {
        for (int i = 0; i < levels.Length; i++)
        {
            double otherSum = other.Length == 0 ? 0 : other[Math.Min(i, other.Length - 1)];
            double total = own[i] + otherSum;
            levels[i].ImbalancePercent = total > 0 ? own[i] / total * 100 : 0;
        }
    }
}
