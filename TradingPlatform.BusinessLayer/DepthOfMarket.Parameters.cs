namespace TradingPlatform.BusinessLayer;

public partial class DepthOfMarket
{
    /// <summary>The book by price level; null parameters (the only form the callers in the build use) give the default aggregation.</summary>
    public DepthOfMarketAggregatedCollections GetDepthOfMarketAggregatedCollections(GetDepthOfMarketParameters parameters)
        => Cumulate(ApplyCumulativeAndImbalance(TakeLevels(ApplyCustomTickSize(this.GetDepthOfMarketAggregatedCollections(), parameters?.GetLevel2ItemsParameters?.CustomTickSize ?? double.NaN), parameters?.GetLevel2ItemsParameters?.LevelsCount ?? 0), parameters), parameters);
}
