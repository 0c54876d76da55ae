namespace TradingPlatform.BusinessLayer;

/// <summary>
/// How a book is to be aggregated (see DepthOfMarket.GetDepthOfMarketAggregatedCollections). The callers in the build
/// pass none (null): the book by price level.
/// </summary>
public partial class GetDepthOfMarketParameters
{
}
