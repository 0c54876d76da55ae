/*
 * Holds the REST endpoint, the market-data and trading WebSocket addresses, a connection name and
 * optional API credentials. The two WebSocket strings are parsed into Uri objects in the
 * constructor, while the REST endpoint stays a plain string.
 */
using System;

namespace HuobiGlobalFullVendor.Connection {
    internal class HuobiConnectionSettings : HuobiGlobalFullVendor.Settings.ConnectionSettingsBase {
        public string RestEndpoint { get; private set; }
        public Uri MarketDataWss { get; private set; }
        public Uri TradingWss { get; private set; }
        public string ApiKey { get; init; }
        public string SecretKey { get; init; }
        public string ConnectionName { get; set; }
        public bool IsTradingMode {
            get {
                // Trading mode is on when either key is non-empty. Only when both are null or
                // empty is the connection treated as market-data only.
                return !(string.IsNullOrEmpty(ApiKey) && string.IsNullOrEmpty(SecretKey));
            }
        }

        public HuobiConnectionSettings(string restEndpoint, string marketDataWss, string tradingWss, string connectionName, string apiKey = null, string secretKey = null) {
            RestEndpoint = restEndpoint;
            MarketDataWss = new Uri(marketDataWss);
            TradingWss = new Uri(tradingWss);
            ConnectionName = connectionName;
            ApiKey = apiKey;
            SecretKey = secretKey;
        }
    }
}
