namespace CryptoComVendor.Protocol.V2
{
    /// <summary>
    /// Where a market's clients send requests (written from CryptoComVendor.Connect's calls). The production
    /// addresses are not in the repository; the settings are set by the host (tests point them at 127.0.0.1).
    /// </summary>
    internal class ClientSettings
    {
        public ClientSettings() { }

        /// <summary>The form CryptoComConsts builds its (hidden) addresses in.</summary>
        public ClientSettings(string restUrl, string userWebsocketUrl, string marketWebsocketUrl)
        {
            RestUrl = restUrl;
            UserWebsocketUrl = userWebsocketUrl;
            MarketWebsocketUrl = marketWebsocketUrl;
        }

        public string RestUrl { get; set; }
        /// <summary>The market-data WebSocket (public channels) the part's Clients/ open.</summary>
        public string MarketWebsocketUrl { get; set; }
        /// <summary>The user WebSocket; when unset, the clients open none.</summary>
        public string UserWebsocketUrl { get; set; }
    }

    internal static class ApiSettings
    {
        public static ClientSettings ProductionSpotClientSettings { get; set; } = new ClientSettings();
        public static ClientSettings ProductionDerivativeClientSettings { get; set; } = new ClientSettings();
    }
}
