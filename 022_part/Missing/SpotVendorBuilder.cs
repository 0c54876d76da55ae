namespace 낗;

using BinanceAPI.Clients;
using BinanceAPI.Clients.Business;
using BinanceAPI.Clients.Models.ApiLimits;
using StreamConnectionManager.Models;
using TradingPlatform.BusinessLayer;

/// <summary>
/// Connection builder for spot (the base of the minimal spot builder SpotFixedEndpointsVendorBuilder and of margin MarginVendorBuilder): the spot or testnet
/// endpoints, spot limits and limiters, the spot clients, the spot message factory and the spot market data vendor.
/// The trading sub-vendor is SpotTradingVendor (on BinanceTradingVendorBase), with the account's user-data stream.
/// </summary>
internal class SpotVendorBuilder : VendorBuilderBase
{
    /// <summary>
    /// The live spot endpoints (REST, and WebSocket without the stream path the base config appends). Their texts are
    /// hidden strings, the same SpotFixedEndpointsVendorBuilder uses; a run can point the connection at another server here.
    /// </summary>
    internal static string RestEndpoint { get; set; } = a.co.냎넉();

    internal static string WssEndpoint { get; set; } = a.co.냎낥();

    public SpotVendorBuilder(IList<SettingItem> settings)
        : base(settings)
    {
    }

    /// <summary>The key public market data is asked with: none, spot market data needs no key.</summary>
    private protected virtual string DefaultApiKey => null;

    public override 낙.VendorBuilder InitConnectionInfo()
    {
        base.InitConnectionInfo();

        var rest = this.connectionInfo.IsTestnet ? BinanceClientConfig.TestnetBaseRestEndpoint : RestEndpoint;
        var wss = this.connectionInfo.IsTestnet ? BinanceClientConfig.TestnetBaseWssEndpoint : WssEndpoint;
        this.connectionInfo.BaseMarketDataRestEndpoint = rest;
        this.connectionInfo.BaseTradingRestEndpoint = rest;
        this.connectionInfo.BaseMarketDataWssEndpoint = wss;
        this.connectionInfo.BaseTradingWssEndpoint = wss;

        return this;
    }

    /// <summary>
    /// The spot feed: the history service's instruments of this feed are the ones 064 serves (the older spot settings'
    /// Loc.BinanceCom; a marker here).
    /// </summary>
    public override 낙.VendorBuilder InitVendorSettings()
    {
        base.InitVendorSettings();
        this.vendorSettings.FeedName = global::BinanceVendor.Resources.BinanceCom;

        return this;
    }

    /// <summary>The exchange's spot stream limits: 5 requests a second, 1024 streams a connection.</summary>
    public override 낙.VendorBuilder InitStreamLimits()
    {
        this.marketDataLimits = new StreamConnectionManagerLimits(maxRequestsPerSecond: 5, maxStreamsPerConnector: 1024, subscriptionsStep: 100);
        this.tradingLimits = new StreamConnectionManagerLimits(maxRequestsPerSecond: 5, maxStreamsPerConnector: 1024, subscriptionsStep: 100);

        return this;
    }

    /// <summary>
    /// Market data and trading share the spot and margin (/sapi) rules, each with its own budget: the margin builder MarginVendorBuilder
    /// takes its limiters from here.
    /// </summary>
    public override 낙.VendorBuilder InitApiLimiters()
    {
        this.marketDataApiLimiter = BinanceApiLimiter.Create(nameof(BinanceApiLimitsRule.Spot), BinanceApiLimitsRule.Spot, BinanceApiLimitsRule.MarginIP, BinanceApiLimitsRule.MarginUserId);
        this.tradingApiLimiter = BinanceApiLimiter.Create(nameof(BinanceApiLimitsRule.Spot), BinanceApiLimitsRule.Spot, BinanceApiLimitsRule.MarginIP, BinanceApiLimitsRule.MarginUserId);

        return this;
    }

    public override 낙.VendorBuilder InitMarketDataApiClient()
    {
        this.marketDataApiClient = new BinanceSpotMarketDataClient(new BinanceClientConfig
        {
            BaseRestEndpoint = this.connectionInfo.BaseMarketDataRestEndpoint,
            ApiKey = this.DefaultApiKey,
            UtcDateTimeFunc = () => Core.Instance.TimeUtils.DateTimeUtcNow,
            SerializerSettings = 낙.VendorConstants.SerializerSettings,
        },
        this.marketDataApiLimiter,
        this.debugLogger);

        return this;
    }

    public override 낙.VendorBuilder InitTradingApiClient()
    {
        this.tradingApiClient = new BinanceSpotTradingClient(new BinanceClientConfig
        {
            BaseRestEndpoint = this.connectionInfo.BaseTradingRestEndpoint,
            ApiKey = this.connectionInfo.ApiKey,
            SecretKey = this.connectionInfo.SecretKey,
            UtcDateTimeFunc = () => Core.Instance.TimeUtils.DateTimeUtcNow,
            SerializerSettings = 낙.VendorConstants.SerializerSettings,
        },
        this.tradingApiLimiter,
        this.debugLogger);

        return this;
    }

    public override 낙.VendorBuilder InitContext()
    {
        base.InitContext();

        this.context.VendorName = a.co.넁();

        return this;
    }

    public override 낙.VendorBuilder InitFactory()
    {
        this.factory = new SpotMessageFactory(this.context);

        return this;
    }

    public override 낙.VendorBuilder InitExternalVendor()
    {
        this.externalMarketDataVendor = new TradingPlatform.DataLayer.ExternalMarketDataVendor.ExternalMarketDataVendor
        {
            MaxNativeTicksLoadingPeriod = TimeSpan.FromHours(1),
            AllowCalculateQuoteAssetVolumePredicate = _ => true,
        };

        return this;
    }

    public override 낙.VendorBuilder InitSymbolVendor()
    {
        var symbolVendor = new SpotMarketDataVendor(this.marketDataConfig)
        {
            ApiClient = this.marketDataApiClient,
            Context = this.context,
            Factory = this.factory,
            ExternalMarketDataVendor = this.externalMarketDataVendor,
            SymbolFiltrationPredicate = this.IsSpotSymbolActive,
            OrderBookProcessorFactory = this.CreateOrderBookProvider,
        };
        ((TradingPlatform.BusinessLayer.Integration.IVendor)symbolVendor).Key = a.co.냎냵();

        this.symbolVendor = symbolVendor;
        this.historyVendor = symbolVendor;
        this.quoteVendor = symbolVendor;
        this.volumeAnalysisVendor = symbolVendor;

        return this;
    }

    /// <summary>
    /// The account's user-data stream endpoint (the exchange's WebSocket API, 077's constant); a run can point the
    /// connection at another server here.
    /// </summary>
    internal static string UserDataWssEndpoint { get; set; } = BinanceAPI.Business.BinanceAccountStreamConnectionAdapter.BaseSpotUserWssEndpoint;

    /// <summary>The trading streams are the account's: signed with the secret key, on the user-data endpoint.</summary>
    public override 낙.VendorBuilder InitStreamAdapterFactories()
    {
        base.InitStreamAdapterFactories();
        this.tradingAdapterFactory = new StreamConnectionManager.Business.StreamAdapterFactory(endpoint =>
            new BinanceAPI.Business.BinanceAccountStreamConnectionAdapter(endpoint, this.connectionInfo.SecretKey, this.debugLogger, 낙.VendorConstants.SerializerSettings));

        return this;
    }

    public override 낙.VendorBuilder InitStreamConnectionManagerConfigs()
    {
        base.InitStreamConnectionManagerConfigs();
        this.tradingConfig = this.tradingConfig with { Endpoint = UserDataWssEndpoint };

        return this;
    }

    /// <summary>The spot account's stream: subscribed on the WebSocket API under the API key.</summary>
    public override 낙.VendorBuilder InitAccountStreamProcessor()
    {
        this.accountStreamProcessor = new global::BinanceVendor.StreamProviders.UserDataStreams.SpotUserDataStream(this.context, this.tradingConfig);

        return this;
    }

    /// <summary>The spot trading sub-vendor, with the keys' account; a connection without keys has no trading.</summary>
    public override 낙.VendorBuilder InitTradingVendor()
    {
        if (string.IsNullOrEmpty(this.connectionInfo.ApiKey) || string.IsNullOrEmpty(this.connectionInfo.SecretKey))
            return this;

        this.tradingVendor = new SpotTradingVendor(this.tradingConfig)
        {
            ApiClient = this.tradingApiClient,
            Context = this.context,
            Factory = this.factory,
            AccountStreamProcessor = this.accountStreamProcessor,
        };

        return this;
    }
}
