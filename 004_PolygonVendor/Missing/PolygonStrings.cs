// The hidden string tables PolygonStrings (REST paths, query keys, stream actions and event codes) and StringTable
// (market names, status) are not in the repository. Nothing is decoded: each accessor returns a marker made from its
// own name. ForexTicksPath and LastForexQuotePath are the paths of the two REST calls this build writes (see
// PolygonRestClient.Vendor.cs); they are markers as well.
namespace PolygonVendor
{
    internal static class PolygonStrings
    {
        internal static string AggregatesPath() => "{AggregatesPath}";
        internal static string AuthAction() => "{AuthAction}";
        internal static string BookEvent() => "{BookEvent}";
        internal static string CryptoExchangesPath() => "{CryptoExchangesPath}";
        internal static string CryptoLimitKey() => "{CryptoLimitKey}";
        internal static string CryptoQuotesPath() => "{CryptoQuotesPath}";
        internal static string CryptoSnapshotPath() => "{CryptoSnapshotPath}";
        internal static string CryptoTradesPath() => "{CryptoTradesPath}";
        internal static string CusipKey() => "{CusipKey}";
        internal static string DateFormat() => "{DateFormat}";
        internal static string DateKey() => "{DateKey}";
        internal static string EventKey() => "{EventKey}";
        internal static string ForexTicksPath() => "{ForexTicksPath}";
        internal static string FromKey() => "{FromKey}";
        internal static string LastForexQuotePath() => "{LastForexQuotePath}";
        internal static string LastTickerKey() => "{LastTickerKey}";
        internal static string LimitKey() => "{LimitKey}";
        internal static string MarketStatusPath() => "{MarketStatusPath}";
        internal static string NewsPath() => "{NewsPath}";
        internal static string NewsTickerKey() => "{NewsTickerKey}";
        internal static string OptionContractPath() => "{OptionContractPath}";
        internal static string OptionDailyPath() => "{OptionDailyPath}";
        internal static string OptionOpenClosePath() => "{OptionOpenClosePath}";
        internal static string OptionSnapshotPath() => "{OptionSnapshotPath}";
        internal static string PairQuoteEvent() => "{PairQuoteEvent}";
        internal static string PairTradeEvent() => "{PairTradeEvent}";
        internal static string PathSeparator() => "{PathSeparator}";
        internal static string RangeSegment() => "{RangeSegment}";
        internal static string StatusEvent() => "{StatusEvent}";
        internal static string StockExchangesPath() => "{StockExchangesPath}";
        internal static string StockQuotesPath() => "{StockQuotesPath}";
        internal static string StockTradesPath() => "{StockTradesPath}";
        internal static string StocksLimitKey() => "{StocksLimitKey}";
        internal static string SubscribeAction() => "{SubscribeAction}";
        internal static string TickerDetailsPath() => "{TickerDetailsPath}";
        internal static string TickerDetailsSuffix() => "{TickerDetailsSuffix}";
        internal static string TickerKey() => "{TickerKey}";
        internal static string TickerSnapshotPath() => "{TickerSnapshotPath}";
        internal static string TickersPath() => "{TickersPath}";
        internal static string ToKey() => "{ToKey}";
        internal static string UnsubscribeAction() => "{UnsubscribeAction}";
    }

    internal static class StringTable
    {
        internal static string CryptoMarket() => "{CryptoMarket}";
        internal static string OkStatus() => "{OkStatus}";
        internal static string StocksMarket() => "{StocksMarket}";
    }
}
