using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using WooXVendor.Common;
using WooXVendor.Core;

namespace WooXVendor
{
    /// <summary>
    /// The factory WooXVendor.Connect calls (WooXConnectionSettings.Create), which the part's settings class lacks: its
    /// addresses are the exchange's (Common/Constants) unless the connection's settings carry an item of the property's
    /// name (RestAPI, HistoricalKlineRestAPI, MarketWs, TradingWs) at their top level.
    /// </summary>
    internal static class WooXConnectionSettingsFactory
    {
        extension(WooXConnectionSettings)
        {
            public static WooXConnectionSettings Create(string applicationId, string apiKey, string secretKey, string connectionName, IList<SettingItem> settings = null)
                => new WooXConnectionSettings(
                    Endpoint(settings, nameof(WooXConnectionSettings.RestAPI), Constants.FUTURES_API_URL),
                    Endpoint(settings, nameof(WooXConnectionSettings.HistoricalKlineRestAPI), Constants.SPOT_PUBLIC_API_URL),
                    applicationId,
                    Endpoint(settings, nameof(WooXConnectionSettings.MarketWs), Constants.WS_FUTURES_PUBLIC_API_URL),
                    Endpoint(settings, nameof(WooXConnectionSettings.TradingWs), Constants.WS_FUTURES_PRIVATE_API_URL),
                    apiKey,
                    secretKey,
                    connectionName);
        }

        private static string Endpoint(IList<SettingItem> settings, string name, string defaultValue)
        {
            var value = settings?.GetValueOrDefault(string.Empty, name);
            return string.IsNullOrEmpty(value) ? defaultValue : value;
        }
    }
}
