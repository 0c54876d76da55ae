using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using WooXVendor.Common;

namespace WooXVendor
{
    /// <summary>
    /// The connection's addresses and keys, as WooXVendor.Connect builds them (ConnectionConfiguration.Create) and the
    /// market connector reads them (RestAPI, HistoricalKlineRestAPI, MarketWs, TradingWs, ApplicationId, ConnectionName).
    /// The addresses are the exchange's (Common/Constants) unless the connection's settings carry an item of the
    /// property's name (RestAPI, HistoricalKlineRestAPI, MarketWs, TradingWs) at their top level.
    /// </summary>
    internal class ConnectionConfiguration
    {
        public string RestAPI { get; private set; }
        public string HistoricalKlineRestAPI { get; private set; }
        public string MarketWs { get; private set; }
        public string TradingWs { get; private set; }
        public string ApplicationId { get; private set; }
        public string ApiKey { get; private set; }
        public string SecretKey { get; private set; }
        public string ConnectionName { get; private set; }

        public static ConnectionConfiguration Create(string applicationId, string apiKey, string secretKey, string connectionName, IList<SettingItem> settings = null)
        {
            return new ConnectionConfiguration
            {
                ApplicationId = applicationId,
                ApiKey = apiKey,
                SecretKey = secretKey,
                ConnectionName = connectionName,
                RestAPI = Endpoint(settings, nameof(RestAPI), Constants.FUTURES_API_URL),
                HistoricalKlineRestAPI = Endpoint(settings, nameof(HistoricalKlineRestAPI), Constants.SPOT_PUBLIC_API_URL),
                MarketWs = Endpoint(settings, nameof(MarketWs), Constants.WS_FUTURES_PUBLIC_API_URL),
                TradingWs = Endpoint(settings, nameof(TradingWs), Constants.WS_FUTURES_PRIVATE_API_URL)
            };
        }

        private static string Endpoint(IList<SettingItem> settings, string name, string defaultValue)
        {
            var value = settings?.GetValueOrDefault(string.Empty, name);
            return string.IsNullOrEmpty(value) ? defaultValue : value;
        }
    }
}
