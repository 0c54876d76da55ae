namespace KuCoinVendor
{
    using TradingPlatform.BusinessLayer.Integration;
    using API;
    using MarketKind = global::KuCoinVendor.Internal.MarketKind;

    /// <summary>One client an adapter runs: its market and, for private clients, its credentials.</summary>
    internal interface IClientSettings
    {
        MarketKind Market { get; }
        KuCoinEnvironment Environment { get; }
        KuCoinCredentials Credentials { get; }
    }

    /// <summary>The public market a client reads: spot or derivatives, each on its own environment.</summary>
    internal abstract class PublicApiMarket
    {
        protected PublicApiMarket(MarketKind kind, KuCoinEnvironment environment)
        {
            this.Kind = kind;
            this.Environment = environment;
        }

        public MarketKind Kind { get; }
        public KuCoinEnvironment Environment { get; }

        internal sealed class MarketSpot : PublicApiMarket
        {
            public MarketSpot(KuCoinEnvironment environment) : base(MarketKind.Spot, environment) { }
        }

        internal sealed class MarketDerivative : PublicApiMarket
        {
            public MarketDerivative(KuCoinEnvironment environment) : base(MarketKind.Futures, environment) { }
        }
    }

    internal class APIClientPublicRESTSettings : IClientSettings
    {
        public APIClientPublicRESTSettings(PublicApiMarket market) => this.MarketInfo = market;

        public PublicApiMarket MarketInfo { get; }
        public MarketKind Market => this.MarketInfo.Kind;
        public KuCoinEnvironment Environment => this.MarketInfo.Environment;
        public KuCoinCredentials Credentials => null;
    }

    internal class KuCoinPublicDerivativeClientSettings : APIClientPublicRESTSettings
    {
        public KuCoinPublicDerivativeClientSettings(PublicApiMarket market) : base(market) { }
    }

    /// <summary>API key, secret and passphrase for the signed requests, and the environment they go to.</summary>
    internal class KuCoinCredentials
    {
        public KuCoinCredentials(string apiKey, string secret, string passphrase, KuCoinEnvironment environment)
        {
            this.ApiKey = apiKey;
            this.Secret = secret;
            this.Passphrase = passphrase;
            this.Environment = environment;
        }

        public string ApiKey { get; }
        public string Secret { get; }
        public string Passphrase { get; }
        public KuCoinEnvironment Environment { get; }
    }

    internal class KuCoinDerivativeCredentials : KuCoinCredentials
    {
        public KuCoinDerivativeCredentials(string apiKey, string secret, string passphrase, KuCoinEnvironment environment)
            : base(apiKey, secret, passphrase, environment) { }
    }

    /// <summary>The wallet asset of a private connection.</summary>
    internal class KuCoinAsset
    {
        public string Id { get; set; }
        public string Name { get; set; }

        public MessageAsset ToMessageAsset() => new() { Id = this.Id, Name = this.Name, MinimumChange = 1e-8 };
    }

    internal class KuCoinPrivateSpotClientSettings : IClientSettings
    {
        public KuCoinPrivateSpotClientSettings(KuCoinAsset asset, KuCoinCredentials credentials, bool margin)
        {
            this.Asset = asset;
            this.Credentials = credentials;
            this.Margin = margin;
        }

        public KuCoinAsset Asset { get; }
        public bool Margin { get; }
        public MarketKind Market => MarketKind.Spot;
        public KuCoinEnvironment Environment => this.Credentials.Environment;
        public KuCoinCredentials Credentials { get; }
    }

    internal class KuCoinDerivativeClientSettings : IClientSettings
    {
        public KuCoinDerivativeClientSettings(KuCoinAsset asset, KuCoinDerivativeCredentials credentials)
        {
            this.Asset = asset;
            this.Credentials = credentials;
        }

        public KuCoinAsset Asset { get; }
        public KuCoinPnLCalcualtionSource PnLCalculationSource { get; set; }
        public MarketKind Market => MarketKind.Futures;
        public KuCoinEnvironment Environment => this.Credentials.Environment;
        public KuCoinCredentials Credentials { get; }
    }
}
