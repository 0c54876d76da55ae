/*
 * Holds stream name strings and sorts each into one of two route groups.
 */
namespace BinanceAPI.Models.Constants
{
    public static class BinanceStream
    {
        public const string TRADE = "trade";
        public const string AGGREGATED_TRADE = "aggTrade";
        public const string TICKER = "ticker";
        public const string BOOK_TICKER = "bookTicker";
        public const string DEPTH = "depth@100ms";
        public const string PARTIAL_DEPTH_500 = "depth5@500ms";
        public const string PARTIAL_DEPTH_1000 = "depth5@1000ms";
        public const string MARK_PRICE = "markPrice@1s";
        public const string KLINE_1m = "kline_1m";

        /// <summary>
        /// Exact match on the constants: "depth@100ms" gives "public" and "kline_1m" gives
        /// "market"; any other string, including other depth intervals or kline periods, and null
        /// returns null.
        /// </summary>
        public static string GetRoute(string stream)
        {
            return stream switch
            {
                BOOK_TICKER or DEPTH or PARTIAL_DEPTH_500 or PARTIAL_DEPTH_1000 => "public",
                MARK_PRICE or TICKER or TRADE or AGGREGATED_TRADE or KLINE_1m => "market",
                _ => null
            };
        }
    }
}
