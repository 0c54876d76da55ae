using System;

namespace CoinbaseProVendor.Net
{
    /// <summary>
    /// The exchange's addresses and REST routes. The REST base and the feed address default to the exchange's public
    /// ones and can be pointed elsewhere (e.g. a replacement server on 127.0.0.1) by the environment variables
    /// COINBASE_PRO_REST_URL and COINBASE_PRO_WS_URL, read on each call. The ping host is the REST base's host.
    /// </summary>
    internal static class Api
    {
        public const string RestUrlVariable = "COINBASE_PRO_REST_URL";
        public const string WsUrlVariable = "COINBASE_PRO_WS_URL";

        private const string DefaultWsUrl = "wss://ws-feed.pro.coinbase.com";

        public static string GetBaseUrl() => Read(RestUrlVariable) ?? CoinbaseConstants.BaseUrl;

        public static string GetWsUrl() => Read(WsUrlVariable) ?? DefaultWsUrl;

        public static string GetHost() => Read(RestUrlVariable) is string url ? new Uri(url).Host : CoinbaseConstants.FeedUrl;

        public static string GetUserAgentH() => "User-Agent";

        public static string GetUserAgent() => typeof(Api).Assembly.GetName().Name;

        private static string Read(string variable)
        {
            var value = Environment.GetEnvironmentVariable(variable);
            return string.IsNullOrWhiteSpace(value) ? null : value;
        }

        internal static class Endpoints
        {
            public const string Products = "/products";
            public const string Currencies = "/currencies";
            public const string Candles = "/candles";
            public const string Trades = "/trades";
            public const string Ticker = "/ticker";
        }
    }
}
