// The URI builders HuobiGlobalVendor.Connect calls (Settings.SpotURI, FuturesURI, SwapLinearURI, SwapInverseURI),
// absent from the part, written from their callers. The host fields default to the exchange's hosts (the part's
// HuobiGlobalConsts.SpotHost and DerivativesHost); a setting of the program or a test points them elsewhere. They stand
// in the entry class, as the part's namespace HuobiGlobalFullVendor.Settings (its settings classes) takes the name.
namespace HuobiGlobalFullVendor
{
    /// <summary>One market's addresses and the credentials of the connection.</summary>
    internal sealed class HuobiEndpoint
    {
        public string Name { get; init; }
        public Uri RestUri { get; init; }
        public Uri WebSocketUri { get; init; }
        /// <summary>The private (account) WebSocket; the spot market's only.</summary>
        public Uri TradingWebSocketUri { get; init; }
        /// <summary>The "Access Key" (spot) or "Sender CompId" (derivatives) selector's value.</summary>
        public string KeyId { get; init; }
        /// <summary>The API access key (the "ApplicationId" setting); null in simple mode.</summary>
        public string ApplicationId { get; init; }
        /// <summary>The API secret key (the "AccessToken" setting); null in simple mode.</summary>
        public string AccessToken { get; init; }

        public bool IsTrading => !string.IsNullOrEmpty(ApplicationId) && !string.IsNullOrEmpty(AccessToken);
    }

    public partial class HuobiGlobalVendor
    {
        internal static class Settings
        {
            public static string SpotRestUrl { get; set; } = "https://api.huobi.pro";
            public static string SpotWebSocketUrl { get; set; } = "wss://api.huobi.pro/ws";
            /// <summary>The spot private stream (the part's HuobiGlobalConsts.SpotWebsocketUrl).</summary>
            public static string SpotTradingWebSocketUrl { get; set; } = "wss://api.huobi.pro/ws/v2";
            public static string DerivativesRestUrl { get; set; } = "https://api.hbdm.com";
            /// <summary>The derivatives WebSocket host; each market adds its own path.</summary>
            public static string DerivativesWebSocketUrl { get; set; } = "wss://api.hbdm.com";

            public static HuobiEndpoint SpotURI(string name, string keyId, string applicationId, string accessToken) =>
                Create(name, SpotRestUrl, SpotWebSocketUrl, keyId, applicationId, accessToken, SpotTradingWebSocketUrl);

            public static HuobiEndpoint FuturesURI(string name, string keyId, string applicationId, string accessToken) =>
                Create(name, DerivativesRestUrl, DerivativesWebSocketUrl.TrimEnd('/') + "/ws", keyId, applicationId, accessToken);

            public static HuobiEndpoint SwapLinearURI(string name, string keyId, string applicationId, string accessToken) =>
                Create(name, DerivativesRestUrl, DerivativesWebSocketUrl.TrimEnd('/') + "/linear-swap-ws", keyId, applicationId, accessToken);

            public static HuobiEndpoint SwapInverseURI(string name, string keyId, string applicationId, string accessToken) =>
                Create(name, DerivativesRestUrl, DerivativesWebSocketUrl.TrimEnd('/') + "/swap-ws", keyId, applicationId, accessToken);

            private static HuobiEndpoint Create(string name, string rest, string ws, string keyId, string applicationId, string accessToken, string tradingWs = null) => new()
            {
                TradingWebSocketUri = tradingWs == null ? null : new Uri(tradingWs),
                Name = name,
                RestUri = new Uri(rest.TrimEnd('/') + "/"),
                WebSocketUri = new Uri(ws),
                KeyId = keyId,
                ApplicationId = applicationId,
                AccessToken = accessToken
            };
        }
    }
}
