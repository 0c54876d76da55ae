/*
 * Collects six topic names as compile-time string constants, so every caller uses one shared
 * spelling for each topic.
 */
namespace 냬
{
    internal class Topics
    {
        internal const string Match = "match";
        internal const string TickerV2 = "tickerV2";
        internal const string Snapshot24h = "snapshot.24h";
        internal const string Level2 = "level2";
        internal const string MarkIndexPrice = "mark.index.price";
        internal const string FundingRate = "funding.rate";
    }
}
