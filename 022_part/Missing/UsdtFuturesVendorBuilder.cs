namespace 낗;

using BinanceAPI.Clients;
using BinanceAPI.Clients.Abstractions;
using BinanceAPI.Clients.Business;
using BinanceAPI.Clients.Models.ApiLimits;
using StreamConnectionManager.Models;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

/// <summary>
/// Connection builder for USDT-margined futures (the base of the COIN-M builder CoinFuturesVendorBuilder, src/_/CoinFuturesVendorBuilder.cs, which overrides
/// each step with the coin-margined clients, rules and endpoints): written from what CoinFuturesVendorBuilder and the base steps call.
/// The USDT-M endpoints, limits and limiter, the USDT-M clients, the futures message factory BinanceOrderFactory, the futures market
/// data vendor FuturesMarketDataVendor (contract symbols), and with keys the futures trading vendor on the account's listen-key stream.
/// </summary>
internal class UsdtFuturesVendorBuilder : VendorBuilderBase
{
    /// <summary>
    /// The live USDT-M endpoints (REST, and WebSocket without the stream path the base config appends). Their texts are
    /// hidden strings absent from the sources (markers here); a run points the connection at another server.
    /// </summary>
    internal static string RestEndpoint { get; set; } = "{낗냖.RestEndpoint}";

    internal static string WssEndpoint { get; set; } = "{낗냖.WssEndpoint}";

    public UsdtFuturesVendorBuilder(IList<SettingItem> settings)
        : base(settings)
    {
    }

    public override 낙.VendorBuilder InitConnectionInfo()
    {
        base.InitConnectionInfo();

        this.connectionInfo.BaseMarketDataRestEndpoint = RestEndpoint;
        this.connectionInfo.BaseTradingRestEndpoint = RestEndpoint;
        this.connectionInfo.BaseMarketDataWssEndpoint = WssEndpoint;
        this.connectionInfo.BaseTradingWssEndpoint = WssEndpoint;

        return this;
    }

    public override 낙.VendorBuilder InitVendorSettings()
    {
        base.InitVendorSettings();

        // As the COIN-M form: market history up to 190 days back, no user-trades window, 100 orders a history page.
        this.vendorSettings.HistoryLoadingPeriod = TimeSpan.FromDays(190);
        this.vendorSettings.UserTradesLoadingPeriod = Timeout.InfiniteTimeSpan;
        this.vendorSettings.OrdersHistoryPerRequestLimit = 100;
        // The feed the futures account worker and trading vendor tell the USDT-M account by (COIN-M names its own).
        this.vendorSettings.FeedName = global::BinanceVendor.Resources.AccountFeedFutures;

        return this;
    }

    /// <summary>The futures stream limits (as the COIN-M form asks them: 200 requests a second, 50 streams a connection).</summary>
    public override 낙.VendorBuilder InitStreamLimits()
    {
        this.marketDataLimits = new StreamConnectionManagerLimits(maxRequestsPerSecond: 200, maxStreamsPerConnector: 50, subscriptionsStep: 50);
        this.tradingLimits = new StreamConnectionManagerLimits(maxRequestsPerSecond: 200, maxStreamsPerConnector: 50, subscriptionsStep: 50);

        return this;
    }

    public override 낙.VendorBuilder InitApiLimiters()
    {
        this.marketDataApiLimiter = BinanceApiLimiter.Create(nameof(BinanceApiLimitsRule.UsdtFutures), BinanceApiLimitsRule.UsdtFutures);
        this.tradingApiLimiter = BinanceApiLimiter.Create(nameof(BinanceApiLimitsRule.UsdtFutures), BinanceApiLimitsRule.UsdtFutures);

        return this;
    }

    public override 낙.VendorBuilder InitMarketDataApiClient()
    {
        this.marketDataApiClient = new BinanceUsdtMFuturesMarketDataClient(new BinanceClientConfig
        {
            BaseRestEndpoint = this.connectionInfo.BaseMarketDataRestEndpoint,
            UtcDateTimeFunc = () => Core.Instance.TimeUtils.DateTimeUtcNow,
            SerializerSettings = 낙.VendorConstants.SerializerSettings,
        },
        this.marketDataApiLimiter,
        this.debugLogger);

        return this;
    }

    public override 낙.VendorBuilder InitTradingApiClient()
    {
        this.tradingApiClient = new BinanceUsdtMFuturesTradingClient(new BinanceClientConfig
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

        this.context.VendorName = a.co.낫();

        return this;
    }

    /// <summary>The futures message factory, with the futures account worker and the close-order worker.</summary>
    public override 낙.VendorBuilder InitFactory()
    {
        this.factory = new BinanceOrderFactory(this.context)
        {
            AccountWorker = new global::BinanceVendor.Business.Factories.Workers.BinanceFactoryAccountWorker(),
            CloseOrderWorker = new BinanceCloseOrderWorker(this.context),
        };

        return this;
    }

    public override 낙.VendorBuilder InitExternalVendor()
    {
        this.externalMarketDataVendor = new TradingPlatform.DataLayer.ExternalMarketDataVendor.ExternalMarketDataVendor
        {
            MaxNativeTicksLoadingPeriod = TimeSpan.FromHours(1),
            AllowCalculateQuoteAssetVolumePredicate = _ => false,
        };

        return this;
    }

    public override 낙.VendorBuilder InitSymbolVendor()
    {
        var symbolVendor = new FuturesMarketDataVendor(this.marketDataConfig)
        {
            ApiClient = this.marketDataApiClient,
            Context = this.context,
            Factory = this.factory,
            ExternalMarketDataVendor = this.externalMarketDataVendor,
            // USDT-M contracts report their state in "status" as spot symbols do (the contract-status test IsContractActive is COIN-M's,
            // whose contracts report "contractStatus").
            SymbolFiltrationPredicate = this.IsSpotSymbolActive,
            OrderBookProcessorFactory = this.CreateFuturesOrderBookProvider,
        };
        ((IVendor)symbolVendor).Key = a.co.냎냵();

        this.symbolVendor = symbolVendor;
        this.historyVendor = symbolVendor;
        this.quoteVendor = symbolVendor;
        this.volumeAnalysisVendor = symbolVendor;

        return this;
    }

    /// <summary>
    /// The futures trading vendor (BinanceOrderVendor, BinanceOrderVendor), only for the trading connection type (as COIN-M): positions,
    /// leverage, the futures account, orders, on the account's listen-key stream (the base step InitAccountStreamProcessor). The account's
    /// trade and order history pager (SymbolHistoryLoader.cs) stands on a base absent from the sources and is not in the build: no
    /// history loading strategies. The balance calculators (as COIN-M's factory gives them) are the futures balance
    /// calculator's: the initial margin in the symbol's quoting currency.
    /// </summary>
    public override 낙.VendorBuilder InitTradingVendor()
    {
        if (this.connectionInfo.ConnectionType != a.co.냡())
            return this;

        this.tradingVendor = new BinanceOrderVendor(this.tradingConfig)
        {
            ApiClient = this.tradingApiClient,
            Context = this.context,
            Factory = this.factory,
            SymbolVendor = this.symbolVendor,
            AccountCalculator = new global::BinanceVendor.BalanceCalculators.UmDelivery.DeliveryMarginCalculator(),
            BalanceCalculatorFactory = (symbol, account) => new 낙.FuturesBalanceCalculator(this.context),
            AccountStreamProcessor = this.accountStreamProcessor,
        };

        return this;
    }
}
