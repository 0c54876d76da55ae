using TradingPlatform.BusinessLayer;

namespace CoinbaseProVendor
{
    /// <summary>
    /// The vendor's constants: the aggregations its history metadata lists (the core names them by type) and the side
    /// tags of its Level2 ids.
    /// </summary>
    internal static class Constants
    {
        public const string HistoryTypeMinute = HistoryAggregationIds.Time;
        public const string HistoryTypeTick = HistoryAggregationIds.Tick;

        public const string CR_BID = "bid";
        public const string CR_ASK = "ask";
    }
}
