// The vendor's constants (BitfinexVendor.Misc.Constants), absent from the repository: written from their callers.
// Stream keys are the public WebSocket's channel names, rangePeriod_* its candle time frames, the URLs the exchange's
// public hosts (the connection's "REST URL" and "WS URL" settings replace them).
namespace BitfinexVendor.Misc
{
    internal static class Constants
    {
        public const string STREAM_KEY_SUBSCRIBE_TICK = "ticker";
        public const string STREAM_KEY_SUBSCRIBE_DEPTH = "book";
        public const string STREAM_KEY_SUBSCRIBE_TRADES = "trades";

        public const string rangePeriod_1m = "1m";
        public const string rangePeriod_5m = "5m";
        public const string rangePeriod_15m = "15m";
        public const string rangePeriod_30m = "30m";
        public const string rangePeriod_1h = "1h";
        public const string rangePeriod_3h = "3h";
        public const string rangePeriod_6h = "6h";
        public const string rangePeriod_12h = "12h";
        public const string rangePeriod_1d = "1D";
        public const string rangePeriod_1w = "1W";
        public const string rangePeriod_2w = "14D";
        public const string rangePeriod_1mo = "1M";

        public const string DEFAULT_REST_URL = "https://api.bitfinex.com";
        public const string DEFAULT_WS_URL = "wss://api-pub.bitfinex.com/ws/2";
        public const string SETTING_REST_URL = "REST URL";
        public const string SETTING_WS_URL = "WS URL";

        public static class Currencies
        {
            public const string USD = "USD";
        }
    }
}
