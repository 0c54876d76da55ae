// The URI builders HuobiGlobalVendor.Connect calls (Settings.SpotURI, FuturesURI, SwapLinearURI, SwapInverseURI),
// absent from the part, written from their callers. The host fields default to the exchange's hosts (the part's
// HuobiGlobalConsts.SpotHost and DerivativesHost); a setting of the program or a test points them elsewhere. They stand
// in the entry class, as the part's namespace HuobiGlobalFullVendor.Settings (its settings classes) takes the name.
// Each market's addresses and the connection's keys are the part's HuobiConnectionSettings.
using HuobiGlobalFullVendor.Connection;

namespace HuobiGlobalFullVendor
{
    public partial class HuobiGlobalVendor
    {
        internal static class Settings
        {
            public static string SpotRestUrl { get; set; } = "https://api.huobi.pro";
            public static string SpotWebSocketUrl { get; set; } = "wss://api.huobi.pro/ws";
            /// <summary>The spot private stream (the part's HuobiGlobalConsts.SpotWebsocketUrl).</summary>
            public static string SpotTradingWebSocketUrl { get; set; } = "wss://api.huobi.pro/ws/v2";
            public static string DerivativesRestUrl { get; set; } = "https://api.hbdm.com";
            /// <summary>The derivatives WebSocket host; each market adds its own paths (market data, account notifications).</summary>
            public static string DerivativesWebSocketUrl { get; set; } = "wss://api.hbdm.com";

            /// <summary>The "Access Key" (spot) or "Sender CompId" (derivatives) selector's value (keyId) names nothing the connection sends.</summary>
            public static HuobiConnectionSettings SpotURI(string name, string keyId, string applicationId, string accessToken) =>
                new(SpotRestUrl.TrimEnd('/') + "/", SpotWebSocketUrl, SpotTradingWebSocketUrl, name, applicationId, accessToken);

            public static HuobiConnectionSettings FuturesURI(string name, string keyId, string applicationId, string accessToken) =>
                Derivatives(name, "/ws", "/notification", applicationId, accessToken);

            public static HuobiConnectionSettings SwapLinearURI(string name, string keyId, string applicationId, string accessToken) =>
                Derivatives(name, "/linear-swap-ws", "/linear-swap-notification", applicationId, accessToken);

            public static HuobiConnectionSettings SwapInverseURI(string name, string keyId, string applicationId, string accessToken) =>
                Derivatives(name, "/swap-ws", "/swap-notification", applicationId, accessToken);

            private static HuobiConnectionSettings Derivatives(string name, string marketPath, string tradingPath, string applicationId, string accessToken) =>
                new(DerivativesRestUrl.TrimEnd('/') + "/", DerivativesWebSocketUrl.TrimEnd('/') + marketPath, DerivativesWebSocketUrl.TrimEnd('/') + tradingPath, name, applicationId, accessToken);
        }
    }
}
