/*
 * Configures a Binance vendor by overriding the base class's initialization steps, and each step
 * returns the same instance so the steps can be chained. Later steps read fields that earlier ones
 * set: the endpoints feed the API clients, the shared limiter is handed to both clients, and
 * serverContext is used by the factory, the processors and the workers. When the connection type
 * is Cross margin, the class builds its own signed spot trading client, a user activity observer
 * and a margin account worker. Other connection types fall back to the base trading client and
 * skip the presentation step.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using System.Threading;
using BinanceAPI.Business;
using BinanceAPI.Clients;
using BinanceAPI.Clients.Business;
using BinanceAPI.Clients.Models.ApiLimits;
using BinanceAPI.Clients.Models;
using BinanceAPI.Models.MarketData;
using BinanceAPI.Models.Trading;
using BinanceAPI.QueryParams;
using ExchangeVendorCommon;
using StreamConnectionManager.Abstractions;
using StreamConnectionManager.Business;
using StreamConnectionManager.Models;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace BinanceVendor
{
    internal class BinanceVendorUniversal : BinanceVendorCentralized
    {
        /// <summary>
        /// Returns the literal text of its own name. It is used as the API key for the unsigned
        /// market data client, and derived classes can override it.
        /// </summary>
        private protected virtual string DefaultApiKey => nameof(DefaultApiKey);

        public BinanceVendorUniversal(IList<SettingItem> vendorSettings) : base(vendorSettings)
        {

        }

        public override ExchangeVendor InitVendorSettings()
        {
            base.InitVendorSettings();

            // On testnet both REST endpoints use the shared testnet URL. Otherwise both are read
            // by the same GetValue call with the same keys, so market data and trading get one
            // base address.
            VendorSettings.BaseMarketDataRestEndpoint = VendorSettings.IsTestnet ? BinanceAPI.Clients.BinanceClientConfig.TestnetBaseRestEndpoint : SettingItems.GetValue<string>(VendorSettingsSpot.BaseMarketDataRestEndpointUniversal, VendorSettingsSpot.BaseTradingRestEndpointUniversal);

            VendorSettings.BaseTradingRestEndpoint = VendorSettings.IsTestnet ? BinanceAPI.Clients.BinanceClientConfig.TestnetBaseRestEndpoint : SettingItems.GetValue<string>(VendorSettingsSpot.BaseMarketDataRestEndpointUniversal, VendorSettingsSpot.BaseTradingRestEndpointUniversal);

            VendorSettings.BaseMarketDataWssEndpoint = VendorSettings.IsTestnet ? BinanceAPI.Clients.BinanceClientConfig.TestnetBaseWssEndpoint : BinanceApiClientDefaultConfig.BaseWssEndpoint;

            // The trading socket points at the account user-data stream endpoint rather than the
            // market data socket endpoint.
            VendorSettings.BaseTradingWssEndpoint = VendorSettings.IsTestnet ? BinanceAPI.Clients.BinanceClientConfig.TestnetBaseWssEndpoint : BinanceAccountStreamConnectionAdapter.BaseSpotUserWssEndpoint;

            return this;
        }

        public override ExchangeVendor InitSettings()
        {
            base.InitSettings();

            // If the base call left no exchange settings, none of the Binance-specific overrides
            // below are applied.
            if (ExchangeSettings == null)
            {
                return this;
            }

            ExchangeSettings.FeedName = Loc.BinanceCom;

            ExchangeSettings.CommentPattern = Loc.BinanceCommentPattern;

            ExchangeSettings.CommentAllowedChars = ExchangeVendorDefaults.CommentAllowedChars.AlphaNumeric;

            // Both loading periods are set to Timeout.InfiniteTimeSpan, which is minus one
            // millisecond.
            ExchangeSettings.UserTradesLoadingPeriod = System.Threading.Timeout.InfiniteTimeSpan;

            ExchangeSettings.HistoryLoadingPeriod = System.Threading.Timeout.InfiniteTimeSpan;

            ExchangeSettings.BrokerId = VendorSettingsExchange.Current.SpotBrokerId;

            ExchangeSettings.OrderBookDepth = 5000;

            return this;
        }

        public override ExchangeVendor InitLimitations()
        {
            // The account and market data streams get separate limit objects with identical
            // values. The base method is not called, so only these limits apply.
            AccountStreamLimits = new StreamConnectionManagerLimits(5, 1000, 200);

            MarketDataStreamLimits = new StreamConnectionManagerLimits(5, 1000, 200);

            return this;
        }

        public override ExchangeVendor InitStreamAdapterFactories()
        {
            base.InitStreamAdapterFactories();

            // The factory keeps a reference to InitAccountStreamAdapter and calls it with a listen
            // key each time an account stream connection is needed.
            StreamAdapterFactory = new StreamAdapterFactory(InitAccountStreamAdapter);

            return this;
        }

        public override ExchangeVendor InitApiLimiter()
        {
            // A single limiter instance is assigned to both fields, so market data and trading
            // requests draw on the same Spot, MarginIP and MarginUserId budgets.
            expectedRestLimiter = tradingLimiter = BinanceApiLimiter.Create(VendorSettingsExchange.Current.TieredRateLimitProvider, BinanceApiLimitsRule.Spot, BinanceApiLimitsRule.MarginIP, BinanceApiLimitsRule.MarginUserId);

            return this;
        }

        public override ExchangeVendor InitApiClients()
        {
            // Request times come from the platform clock instead of the machine clock. No secret
            // key is supplied, so this client carries only DefaultApiKey.
            marketDataClient = new BinanceSpotMarketDataClient(new BinanceClientConfig { BaseRestEndpoint = VendorSettings.BaseMarketDataRestEndpoint, ApiKey = DefaultApiKey, UtcDateTimeFunc = () => Core.Instance.TimeUtils.DateTimeUtcNow, SerializerSettings = ExchangeVendorDefaults.SerializerSettings }, expectedRestLimiter, httpClient);

            return this;
        }

        public override ExchangeVendor InitApiClientsTrading()
        {
            // Only Cross margin builds the trading client here; every other connection type uses
            // the base implementation.
            if (VendorSettings.ConnectionType != VendorSettingsSpot.MarginType.Cross.Name)
            {
                return base.InitApiClientsTrading();
            }

            // This signed client shares the same limiter and HTTP client as the market data
            // client.
            tradingClient = new BinanceSpotTradingClient(new BinanceClientConfig { BaseRestEndpoint = VendorSettings.BaseTradingRestEndpoint, ApiKey = VendorSettings.ApiKey, SecretKey = VendorSettings.SecretKey, UtcDateTimeFunc = () => Core.Instance.TimeUtils.DateTimeUtcNow, SerializerSettings = ExchangeVendorDefaults.SerializerSettings }, tradingLimiter, httpClient);

            return this;
        }

        public override ExchangeVendor InitContext()
        {
            base.InitContext();

            serverContext.VendorName = Loc.ViaUniversalBinanceApi;

            if (VendorSettings.ConnectionType == VendorSettingsSpot.MarginType.Cross.Name)
            {
                // The observer is keyed by the first eight characters of the API key, so a key
                // shorter than eight characters makes the range expression throw.
                serverContext.UserActivityObserver = new UserActivityObserver(VendorSettings.ApiKey[..8]);
            }

            return this;
        }

        public override ExchangeVendor InitDataRetriveFactory()
        {
            dataRetrieveFactory = new BinanceDataRetrieveFactory(serverContext)
            {
                AccountWorker = new BinanceAccountWorker(),
                CloseOrderWorker = new BinanceCloseOrderWorker(serverContext)
            };

            return this;
        }

        public override ExchangeVendor InitMarketDataStreamProcessor()
        {
            marketDataStreamProcessor = new BinanceMarketDataStreamProcessor(serverContext, streamConnectionManager);

            return this;
        }

        public override ExchangeVendor InitExternalMarketDataVendor()
        {
            // Native ticks are loaded in windows of at most one hour, and quote asset volume may
            // be calculated for every symbol because the predicate always returns true.
            externalMarketDataVendor = new TradingPlatform.DataLayer.ExternalMarketDataVendor.ExternalMarketDataVendor
            {
                MaxNativeTicksLoadingPeriod = TimeSpan.FromHours(1),
                AllowCalculateQuoteAssetVolumePredicate = _ => true
            };

            return this;
        }

        public override ExchangeVendor InitBinanceVendor()
        {
            // One vendor object fills four roles: the Binance vendor, the group vendor, the
            // history provider and the realtime provider. Its key is set through the IVendor
            // interface.
            var vendor = new BinanceVendorCurrent(DataVendorSettings)
            {
                ApiClient = marketDataClient,
                Context = serverContext,
                Factory = dataRetrieveFactory,
                ExternalMarketDataVendor = externalMarketDataVendor,
                SymbolFiltrationPredicate = VendorSymbolFiltrationPredicate,
                OrderBookProcessorFactory = CreateOrderBookProcessor
            };

            ((IVendor)vendor).Key = VendorSettingsExchange.DataVendorName;

            BinanceVendor = vendor;

            GroupVendor = vendor;

            InternalHistoryProvider = vendor;

            RealtimeDataProvider = vendor;

            return this;
        }

        public override ExchangeVendor InitPresentation()
        {
            // For connection types other than Cross, accountWorker is not assigned by this method.
            if (VendorSettings.ConnectionType != VendorSettingsSpot.MarginType.Cross.Name)
            {
                return this;
            }

            // Each symbol and account pair gets a new MultiAssetBalanceCalculator.
            var balanceCalculatorFactory = new BalanceCalculatorFactory((symbol, account) => new MultiAssetBalanceCalculator());

            var symbolsComparer = new BinanceSymbolsComparer();

            // A history strategy is null when its loading option is turned off. The trade strategy
            // shares the worker's symbol comparer, while the order strategy gets none. The market
            // data stream processor also serves as the account stream processor.
            accountWorker = new BinanceMarginAccountWorker(streamConnectionManager) { ApiClient = tradingClient, Context = serverContext, Factory = dataRetrieveFactory, SymbolComparer = symbolsComparer, BalanceCalculatorFactory = balanceCalculatorFactory, AccountTradesLoadingStrategy = !ExchangeSettings.AllowLoadUserTradesHistory ? null : new HistoryLoadingByDayStrategy<BinanceAccountTrade>(serverContext, HistoryLoadingDelegate, ExchangeSettings.UserTradesPerRequestLimit) { SymbolsComparer = symbolsComparer }, AccountOrdersLoadingStrategy = !ExchangeSettings.AllowLoadUserOrdersHistory ? null : new HistoryLoadingByDayStrategy<BinanceOrder>(serverContext, HistoryLoadingDelegateOrders, ExchangeSettings.OrdersHistoryPerRequestLimit), AccountStreamProcessor = marketDataStreamProcessor };

            return this;
        }

        private IStreamConnectionAdapter InitAccountStreamAdapter(string listenKey)
        {
            // Each adapter is built from the listen key it is given plus the configured secret key
            // and shared serializer settings.
            return new BinanceAccountStreamConnectionAdapter(listenKey, VendorSettings.SecretKey, httpClient, ExchangeVendorDefaults.SerializerSettings);
        }

        private Task<BinanceResponse<BinanceAccountTrade[]>> HistoryLoadingDelegate(string symbol, long startTime, long endTime, CancellationToken cancellationToken)
        {
            // The linked source cancels the request when either the connection or the caller
            // cancels.
            var cancellationTokenSource = CancellationTokenSource.CreateLinkedTokenSource(serverContext.ConnectionCancellation, cancellationToken);

            var accountTradesTask = tradingClient.GetAccountTradesAsync(new BinanceAccountTradesQueryParams { Symbol = symbol, StartTime = startTime, Limit = ExchangeSettings.UserTradesPerRequestLimit }, expectedRequestPriority: BinanceRequestPriority.Low, token: cancellationTokenSource.Token);

            // The continuation runs with CancellationToken.None so the linked source is disposed
            // whatever way the request ends. The caller receives the request task itself, not the
            // continuation.
            accountTradesTask.ContinueWith(task => cancellationTokenSource.Dispose(), CancellationToken.None);

            return accountTradesTask;
        }

        private Task<BinanceResponse<BinanceOrder[]>> HistoryLoadingDelegateOrders(string symbol, long startTime, long endTime, CancellationToken cancellationToken)
        {
            // Order history follows the same pattern as trade history: a linked token, a
            // low-priority request capped at the per-request limit, and disposal of the source
            // once the request finishes.
            var cancellationTokenSource = CancellationTokenSource.CreateLinkedTokenSource(serverContext.ConnectionCancellation, cancellationToken);

            var accountOrdersTask = tradingClient.GetAllOrdersAsync(new BinanceOrdersQueryParams { Symbol = symbol, StartTime = startTime, Limit = ExchangeSettings.OrdersHistoryPerRequestLimit }, expectedRequestPriority: BinanceRequestPriority.Low, token: cancellationTokenSource.Token);

            accountOrdersTask.ContinueWith(task => cancellationTokenSource.Dispose(), CancellationToken.None);

            return accountOrdersTask;
        }
    }
}
