/*
 * Defines the topic names used on Bybit streams: market topics (order book depths, public trades,
 * tickers), which the market adapter matches after stripping the last segment of a stream name,
 * and private topics (position, execution, order, wallet), matched by exact stream name.
 */
namespace BybitV5API.API
{
    /// <summary>
    /// https://bybit-exchange.github.io/docs/v5/ws/connect
    /// </summary>
    class BybitMarketTopicType
    {
        public const string ORDER_BOOK_1 = "orderbook.1";
        public const string ORDER_BOOK_50 = "orderbook.50";
        public const string ORDER_BOOK_200 = "orderbook.200";
        public const string ORDER_BOOK_100 = "orderbook.100";
        public const string TRADE = "publicTrade";
        public const string TIKERS = "tickers";
    }

    /// <summary>
    /// https://bybit-exchange.github.io/docs/v5/ws/connect
    /// </summary>
    class BybitTradingTopicType
    {
        public const string POSITION = "position";
        public const string EXECUTION = "execution";
        public const string ORDER = "order";
        public const string WALLET = "wallet";
    }
}
