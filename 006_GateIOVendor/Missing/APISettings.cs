namespace GateIOVendor
{
    using System;
    using global::GateIOVendor.Utils;

    /// <summary>
    /// What the wrapper's Connect hands an inner vendor: the environment (mainnet/demo), the market name, the base
    /// address and network as the factory got them, the product switches, and the REST and stream addresses used.
    /// </summary>
    internal class APISettings
    {
        public string Environment { get; set; }
        public string Name { get; set; }
        public string Market { get; set; }
        public string BaseUrl { get; set; }
        public string Network { get; set; }
        public bool IsTestnet { get; set; }
        public GateIOProductType Products { get; } = new GateIOProductType();
        public string RestEndpoint { get; set; }
        public string SpotWebsocketEndpoint { get; set; }
        public string FuturesUsdtWebsocketEndpoint { get; set; }
        public string FuturesBtcWebsocketEndpoint { get; set; }
    }

    /// <summary>
    /// Creates the settings of a connection. The base address the wrapper passes is a resource text (a marker here);
    /// an absolute http(s) address is used as the REST address, otherwise the part's endpoints (Utils.GateIOConsts),
    /// held in the static fields below so a setting can point the vendor at another server.
    /// </summary>
    internal static class APISettingsFactory
    {
        public static string RestEndpoint = GateIOConsts.RestEndpoint;
        public static string TestNetRestEndpoint = GateIOConsts.TestNetRestEndpoint;
        public static string SpotWebsocketEndpoint = GateIOConsts.SpotWebsocketEndpoint;
        public static string FuturesUsdtWebsocketEndpoint = GateIOConsts.FuturesUsdtWebsocketEndpoint;
        public static string FuturesBtcWebsocketEndpoint = GateIOConsts.FuturesBtcWebsocketEndpoint;
        public static string TestNetFuturesWebsocketEndpoint = GateIOConsts.TestNetFuturesWebsocketEndpoint;

        public static APISettings CreatePublic(string environment, string name, string market, string baseUrl, string network = null)
            => Create(environment, name, market, baseUrl, network);

        public static APISettings CreatePrivate(string environment, string name, string market, string baseUrl, string network = null)
            => Create(environment, name, market, baseUrl, network);

        private static APISettings Create(string environment, string name, string market, string baseUrl, string network)
        {
            bool testnet = network != null;
            bool absolute = Uri.TryCreate(baseUrl, UriKind.Absolute, out var uri) && (uri.Scheme == Uri.UriSchemeHttp || uri.Scheme == Uri.UriSchemeHttps);
            return new APISettings
            {
                Environment = environment,
                Name = name,
                Market = market,
                BaseUrl = baseUrl,
                Network = network,
                IsTestnet = testnet,
                RestEndpoint = absolute ? baseUrl : testnet ? TestNetRestEndpoint : RestEndpoint,
                SpotWebsocketEndpoint = SpotWebsocketEndpoint,
                FuturesUsdtWebsocketEndpoint = testnet ? TestNetFuturesWebsocketEndpoint : FuturesUsdtWebsocketEndpoint,
                FuturesBtcWebsocketEndpoint = FuturesBtcWebsocketEndpoint
            };
        }
    }

    /// <summary>The private (keyed) settings: API key, secret and pass phrase over the public settings.</summary>
    internal class PrivateAPISettings
    {
        public PrivateAPISettings(string apiKey, string apiSecretKey, string passPhrase, APISettings settings)
        {
            this.ApiKey = apiKey;
            this.ApiSecretKey = apiSecretKey;
            this.PassPhrase = passPhrase;
            this.Settings = settings;
        }

        public string ApiKey { get; }
        public string ApiSecretKey { get; }
        public string PassPhrase { get; }
        public APISettings Settings { get; }
    }

    /// <summary>The testnet settings: key and secret over the testnet's public settings (no pass phrase).</summary>
    internal class TestnetAPISettings : PrivateAPISettings
    {
        public TestnetAPISettings(string apiKey, string apiSecretKey, APISettings settings)
            : base(apiKey, apiSecretKey, null, settings)
        {
        }
    }
}
