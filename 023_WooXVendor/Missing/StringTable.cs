using WooXVendor.Common;

namespace WooXVendor
{
    /// <summary>
    /// The market connector's hidden string table (paths, parameter names, topics, log texts). Its data is not in the
    /// repository: each accessor returns a marker of its own name, decoded nowhere. The trade, ticker and order book
    /// topics are joined to the stream adapter's topic constants that parse those messages (Constants.S38, S41, S34), the quote
    /// topic to the part's readable best-bid-offer topic (WebSocketTopics.Bbo), which the adapter parses into a WooXQuote.
    /// </summary>
    internal static partial class StringTable
    {
        internal static string LongPositionSuffix() => "{LongPositionSuffix}";
        internal static string ShortPositionSuffix() => "{ShortPositionSuffix}";
        internal static string ListenerIdSuffix() => "{ListenerIdSuffix}";
        internal static string SymbolsPath() => "{SymbolsPath}";
        internal static string AssetsPath() => "{AssetsPath}";
        internal static string SymbolParam() => "{SymbolParam}";
        internal static string TypeParam() => "{TypeParam}";
        internal static string StartTimeParam() => "{StartTimeParam}";
        internal static string EndTimeParam() => "{EndTimeParam}";
        internal static string PageParam() => "{PageParam}";
        internal static string SizeParam() => "{SizeParam}";
        internal static string KlineHistoryPath() => "{KlineHistoryPath}";
        internal static string LimitParam() => "{LimitParam}";
        internal static string MarketTradesPath() => "{MarketTradesPath}";
        internal static string TradeHistoryPath() => "{TradeHistoryPath}";
        internal static string FuturesPath() => "{FuturesPath}";
        internal static string QuoteTopic() => WebSocketTopics.Bbo;
        internal static string MarkPriceTopic() => "{MarkPriceTopic}";
        internal static string OpenInterestTopic() => "{OpenInterestTopic}";
        internal static string FundingRateTopic() => "{FundingRateTopic}";
        internal static string ConnectionErrorPrefix() => "{ConnectionErrorPrefix}";
        internal static string ConnectionErrorSuffix() => "{ConnectionErrorSuffix}";
        internal static string CriticalLabel() => "{CriticalLabel}";
        internal static string DisconnectedPrefix() => "{DisconnectedPrefix}";
        internal static string DisconnectedSuffix() => "{DisconnectedSuffix}";
        internal static string RequestEvent() => "{RequestEvent}";
        internal static string OrderBookRequestType() => "{OrderBookRequestType}";
        internal static string TopicSeparator() => "{TopicSeparator}";
        internal static string TradeTopic() => Constants.S38;
        internal static string TickerTopic() => Constants.S41;
        internal static string OrderBookTopic() => Constants.S34;
    }
}
