/*
 * Builds the services for one vendor connection from a list of setting items through a chain of
 * Init steps. Each step stores its result in a shared field and returns the builder, so the calls
 * can be chained. Create picks a concrete builder by testing the connection name for substrings,
 * and Build copies the fields into a BinanceVendorServices object. Steps read fields set by
 * earlier steps, so the order matters. Connection info comes before vendor settings, and vendor
 * settings before the debug logger. Limits and adapter factories come before the stream configs,
 * and the trading client, context and trading config come before the account stream processor.
 */
namespace 낗
{
    using System;
    using System.Collections.Generic;
    using System.Threading;
    using 낙;
    using TradingPlatform.BusinessLayer;

    internal abstract class VendorBuilderBase : VendorBuilder
    {
        /// <summary>
        /// The Init steps fill these fields, and later steps and Build read them. A field whose
        /// step has not run keeps its default value, and that value is what later steps pass on.
        /// </summary>
        private protected string connectionName;
        private protected BinanceConnectionInfo connectionInfo;
        private protected StreamConnectionManager.Abstractions.IDebugLogger debugLogger;
        private protected StreamConnectionManager.Models.StreamConnectionManagerLimits marketDataLimits;
        private protected StreamConnectionManager.Models.StreamConnectionManagerLimits tradingLimits;
        private protected StreamConnectionManager.Business.StreamAdapterFactory marketDataAdapterFactory;
        private protected StreamConnectionManager.Business.StreamAdapterFactory tradingAdapterFactory;
        private protected StreamConnectionManager.Models.StreamConnectionManagerConfig marketDataConfig;
        private protected StreamConnectionManager.Models.StreamConnectionManagerConfig tradingConfig;
        private protected BinanceAPI.Clients.Business.BinanceApiLimiter marketDataApiLimiter;
        private protected BinanceAPI.Clients.Business.BinanceApiLimiter tradingApiLimiter;
        private protected BinanceAPI.Clients.Abstractions.IBinanceMarketDataClient marketDataApiClient;
        private protected BinanceAPI.Clients.Abstractions.IBinanceTradingClient tradingApiClient;
        private protected BinanceVendorSettings vendorSettings;
        private protected VendorContext context;
        private protected VendorFactory factory;
        private protected IBinanceStreamConnection accountStreamProcessor;
        private protected TradingPlatform.DataLayer.ExternalMarketDataVendor.ExternalMarketDataVendor externalMarketDataVendor;
        private protected TradingPlatform.BusinessLayer.Integration.ISymbolVendor symbolVendor;
        private protected TradingPlatform.BusinessLayer.Integration.IQuoteVendor quoteVendor;
        private protected TradingPlatform.BusinessLayer.Integration.IHistoryVendor historyVendor;
        private protected TradingPlatform.BusinessLayer.Integration.IVolumeAnalysisVendor volumeAnalysisVendor;
        private protected TradingPlatform.BusinessLayer.Integration.ITradingVendor tradingVendor;
        private protected readonly IList<TradingPlatform.BusinessLayer.SettingItem> settingItems;

        /// <summary>
        /// Nothing in this class assigns marketDataLimits, tradingLimits, marketDataApiClient or
        /// factory, yet the shown steps read them. Derived builders must supply them through these
        /// steps or overrides before the steps that read them run.
        /// </summary>
        public abstract VendorBuilder InitStreamLimits();
        public abstract VendorBuilder InitApiLimiters();
        public abstract VendorBuilder InitMarketDataApiClient();
        public abstract VendorBuilder InitFactory();
        public abstract VendorBuilder InitExternalVendor();
        public abstract VendorBuilder InitSymbolVendor();
        public abstract VendorBuilder InitTradingVendor();

        /// <summary>
        /// UtcTimeFunc is static, so assigning it once here makes every limiter instance, in every
        /// connection, take its UTC time from the platform's time utilities instead of the system
        /// clock.
        /// </summary>
        static VendorBuilderBase()
        {
            BinanceAPI.Clients.Business.BinanceApiLimiter.UtcTimeFunc = () => TradingPlatform.BusinessLayer.Core.Instance.TimeUtils.DateTimeUtcNow;
        }

        protected VendorBuilderBase(IList<TradingPlatform.BusinessLayer.SettingItem> settings)
        {
            settingItems = settings;
        }

        /// <summary>
        /// The first matching substring wins. A name that contains several of the tested substrings
        /// gets the earliest builder in this sequence. The connection name is set by the object
        /// initializer, so it is not yet set inside the builder constructors. A name that matches
        /// none of them throws ArgumentException, and a null name fails at the first Contains call.
        /// </summary>
        public static VendorBuilder Create(string connectionName, IList<TradingPlatform.BusinessLayer.SettingItem> settings)
        {
            if (connectionName.Contains(a.co.낛()))
            {
                return new CoinFuturesVendorBuilder(settings)
                {
                    connectionName = connectionName,
                };
            }

            if (connectionName.Contains(a.co.낫()))
            {
                return new UsdtFuturesVendorBuilder(settings)
                {
                    connectionName = connectionName,
                };
            }

            if (connectionName.Contains(a.co.냩()))
            {
                return new MarginVendorBuilder(settings)
                {
                    connectionName = connectionName,
                };
            }

            if (connectionName.Contains(a.co.냠()))
            {
                return new SpotFixedEndpointsVendorBuilder(settings)
                {
                    connectionName = connectionName,
                };
            }

            if (connectionName.Contains(a.co.넁()))
            {
                return new SpotVendorBuilder(settings)
                {
                    connectionName = connectionName,
                };
            }

            throw new ArgumentException(a.co.넌냢() + connectionName);
        }

        /// <summary>
        /// The API and secret keys fall back to null when absent, while the connection type is read
        /// with GetValue and has no default. The ping endpoint is fixed rather than read from
        /// settings.
        /// </summary>
        public virtual VendorBuilder InitConnectionInfo()
        {
            connectionInfo = new BinanceConnectionInfo
            {
                ApiKey = settingItems.GetValueOrDefault<string>(null, a.co.냧(), a.co.넌냉()),
                SecretKey = settingItems.GetValueOrDefault<string>(null, a.co.냧(), a.co.넌넆()),
                ConnectionType = settingItems.GetValue<string>(a.co.냧(), TradingPlatform.BusinessLayer.Integration.Vendor.CONNECTION),
                PingEndpoint = a.co.낢(),
            };

            // Both flags compare the same setting, read with the same default, against separate
            // constants, and both require the same connection type. For any other connection type,
            // both stay false.
            connectionInfo.IsTestnet = connectionInfo.ConnectionType == a.co.냡() && settingItems.GetValueOrDefault<string>(a.co.낚(), a.co.냧(), a.co.냪()) == a.co.낺();
            connectionInfo.IsPortfolioMargin = connectionInfo.ConnectionType == a.co.냡() && settingItems.GetValueOrDefault<string>(a.co.낚(), a.co.냧(), a.co.냪()) == a.co.냸();

            return this;
        }

        /// <summary>
        /// This step reads connectionInfo, so InitConnectionInfo must run first. Each default
        /// applies when its setting is absent. Enum values read as int and cast are not
        /// range-checked, so an unknown number becomes an undefined enum value. Level1UpdatePeriod
        /// and CheckOrdersInterval are read as seconds (defaults 3 and 15), and
        /// OpenInterestUpdatePeriod as milliseconds (default 0, giving TimeSpan.Zero). The two
        /// per-request limits are fixed at 1000 rather than taken from settings.
        /// </summary>
        public virtual VendorBuilder InitVendorSettings()
        {
            vendorSettings = new BinanceVendorSettings
            {
                IsTestnet = connectionInfo.IsTestnet,
                Level1UpdateFrequency = GetSettingValue<Level1UpdateFrequency>(a.co.냐(), Level1UpdateFrequency.낒냰넏),
                Level1UpdatePeriod = TimeSpan.FromSeconds(GetSettingValue<int>(a.co.냃(), 3)),
                AccountCustomName = GetSettingValue<string>(a.co.넌냺(), string.Empty),
                AllowLoadUserTradesHistory = GetSettingValue<bool>(a.co.낵(), true),
                AllowLoadUserOrdersHistory = GetSettingValue<bool>(a.co.낡(), true),
                SlTpTriggerPrice = GetSettingValue<PnlCalculationPrice>(a.co.넇(), PnlCalculationPrice.낒냰낾),
                CalculatePnlLocally = GetSettingValue<bool>(a.co.냳(), true),
                PnlCalculationPrice = (PnlCalculationPrice)GetSettingValue<int>(a.co.냍(), 1),
                PnlCalculationFormula = (PnlCalculationFormula)GetSettingValue<int>(a.co.냰(), 0),
                OpenInterestMode = (OpenInterestMode)GetSettingValue<int>(a.co.낖(), 0),
                OpenInterestUpdatePeriod = TimeSpan.FromMilliseconds(GetSettingValue<int>(a.co.냔(), 0)),
                RealtimeTradesSource = (RealtimeTradesSource)GetSettingValue<int>(a.co.냜(), 0),
                LoadFundingRatesEnabled = GetSettingValue<bool>(a.co.냨(), true),
                CheckOrdersInterval = TimeSpan.FromSeconds(GetSettingValue<int>(a.co.넌냈(), 15)),
                StreamConnectionLibrary = (StreamConnectionManager.Models.StreamConnectionLibrary)GetSettingValue<int>(a.co.넌냫(), 1),
                UseAutoBorrowing = GetSettingValue<bool>(a.co.냗(), false),
                CloseListenKeyOnDisconnect = GetSettingValue<bool>(a.co.넌냹(), false),
                UserTradesPerRequestLimit = 1_000,
                OrdersHistoryPerRequestLimit = 1_000,
                IsTraceLogsEnabled = GetSettingValue<bool>(a.co.넌낥(), false),
            };

            return this;
        }

        /// <summary>
        /// The logger is created only when trace logs are enabled. Otherwise debugLogger stays
        /// null, and the stream configs, the adapters and the context's Logger all receive null.
        /// This step must follow InitVendorSettings.
        /// </summary>
        public VendorBuilder InitDebugLogger()
        {
            if (vendorSettings.IsTraceLogsEnabled)
            {
                debugLogger = new BinanceVendor.Misc.BinanceLogger(connectionName);
            }

            return this;
        }

        /// <summary>
        /// The factories hold delegates, not adapters. Each adapter is created when a factory is
        /// invoked for an endpoint, and it reads debugLogger at that moment, not when this step
        /// runs.
        /// </summary>
        public virtual VendorBuilder InitStreamAdapterFactories()
        {
            marketDataAdapterFactory = new StreamConnectionManager.Business.StreamAdapterFactory(CreateMarketDataAdapter);
            tradingAdapterFactory = new StreamConnectionManager.Business.StreamAdapterFactory(CreateTradingAdapter);

            return this;
        }

        /// <summary>
        /// This step needs connectionInfo, both limit fields, both adapter factories and
        /// debugLogger. The market data endpoint gets a fixed suffix appended, while the trading
        /// endpoint is used as is. Both predicates refuse reconnection only for keys whose topic
        /// equals one constant; every other topic may reconnect.
        /// </summary>
        public virtual VendorBuilder InitStreamConnectionManagerConfigs()
        {
            marketDataConfig = new StreamConnectionManager.Models.StreamConnectionManagerConfig
            {
                Endpoint = connectionInfo.BaseMarketDataWssEndpoint + a.co.넌냙(),
                SilentReconnectionPeriod = TimeSpan.FromHours(12), // https://developers.binance.com/docs/derivatives/option/websocket-market-streams#connection-management
                Limits = marketDataLimits,
                StreamAdapterFactory = marketDataAdapterFactory,
                IsReconnectionAllowedPredicate = key => key.Topic != a.co.냎냼(),
                DebugLogger = debugLogger,
            };

            tradingConfig = new StreamConnectionManager.Models.StreamConnectionManagerConfig
            {
                Endpoint = connectionInfo.BaseTradingWssEndpoint,
                SilentReconnectionPeriod = TimeSpan.FromHours(12), // https://developers.binance.com/docs/derivatives/option/websocket-market-streams#connection-management
                Limits = tradingLimits,
                StreamAdapterFactory = tradingAdapterFactory,
                IsReconnectionAllowedPredicate = key => key.Topic != a.co.냎냼(),
                DebugLogger = debugLogger,
            };

            return this;
        }

        /// <summary>
        /// The base version assigns nothing. tradingApiClient stays unset unless an override
        /// assigns it before InitAccountStreamProcessor runs.
        /// </summary>
        public virtual VendorBuilder InitTradingApiClient()
        {
            return this;
        }

        public virtual VendorBuilder InitContext()
        {
            // The ticker delegates read marketDataApiClient when the context invokes them, not
            // now. The client therefore only has to be set before the first call.
            context = new VendorContext(GetTickers, GetPriceTickers)
            {
                ConnectionSettings = connectionInfo,
                Settings = vendorSettings,
                Logger = debugLogger,
            };

            return this;
        }

        public virtual VendorBuilder InitAccountStreamProcessor()
        {
            // By default, the account stream is the spot listen-key user data stream. It needs
            // tradingApiClient, context and tradingConfig to be set already.
            accountStreamProcessor = new SpotListenKeyUserDataStream(tradingApiClient, context, tradingConfig);

            return this;
        }

        /// <summary>
        /// This only copies fields. A service whose step never ran arrives with the value its field
        /// still holds.
        /// </summary>
        public BinanceVendorServices Build()
        {
            return new BinanceVendorServices
            {
                ConnectionSettings = connectionInfo,
                MarketDataApiLimiter = marketDataApiLimiter,
                TradingApiLimiter = tradingApiLimiter,
                MarketDataApiClient = marketDataApiClient,
                TradingApiClient = tradingApiClient,
                Context = context,
                SymbolVendor = symbolVendor,
                QuoteVendor = quoteVendor,
                HistoryVendor = historyVendor,
                VolumeAnalysisVendor = volumeAnalysisVendor,
                TradingVendor = tradingVendor,
            };
        }

        /// <summary>
        /// A symbol counts as active unless its status equals one of three constants, so a null or
        /// unrecognised status also counts as active.
        /// </summary>
        private protected bool IsSpotSymbolActive(BinanceAPI.Models.MarketData.BinanceSymbol symbol)
        {
            return symbol.Status != a.co.넌넅() && symbol.Status != a.co.넌냑() && symbol.Status != a.co.넌나();
        }

        /// <summary>
        /// Unlike the spot check, this one is inclusive: only two status values count as active,
        /// and a null status counts as inactive.
        /// </summary>
        private protected bool IsContractActive(BinanceAPI.Models.MarketData.BinanceSymbol symbol)
        {
            var contractStatus = symbol.ContractStatus;

            return contractStatus == a.co.넌넍() || contractStatus == a.co.넌냅();
        }

        /// <summary>
        /// A symbol counts as margin when it appears in the cross margin pairs or is a key of the
        /// isolated margin symbols. A cache that is null is skipped, so if both are null the result
        /// is false. This reads context, so InitContext must have run.
        /// </summary>
        private protected bool IsMarginSymbol(BinanceAPI.Models.MarketData.BinanceSymbol symbol)
        {
            if (context.Cache.CrossMarginPairs is { } crossMarginPairs
                && crossMarginPairs.Contains(symbol.Name))
            {
                return true;
            }

            if (context.Cache.IsolatedMarginSymbols is { } isolatedMarginSymbols
                && isolatedMarginSymbols.ContainsKey(symbol.Name))
            {
                return true;
            }

            return false;
        }

        private protected BinanceOrderBookProvider CreateOrderBookProvider()
        {
            return new BinanceOrderBookProvider(marketDataApiClient, context, factory);
        }

        /// <summary>
        /// This returns the futures subclass through the base type, so callers use both providers
        /// the same way. Both providers need marketDataApiClient, context and factory to be set.
        /// </summary>
        private protected BinanceOrderBookProvider CreateFuturesOrderBookProvider()
        {
            return new FuturesOrderBookProvider(marketDataApiClient, context, factory);
        }

        /// <summary>
        /// Every setting read here is looked up by its name under one fixed group. The default is
        /// used when the setting is absent.
        /// </summary>
        private T GetSettingValue<T>(string name, T defaultValue)
        {
            return settingItems.GetValueOrDefault(defaultValue, a.co.넑(), name);
        }

        private StreamConnectionManager.Abstractions.IStreamConnectionAdapter CreateMarketDataAdapter(string endpoint)
        {
            return new BinanceAPI.Business.BinanceStreamConnectionAdapter(endpoint, debugLogger, 낙.VendorConstants.SerializerSettings);
        }

        private StreamConnectionManager.Abstractions.IStreamConnectionAdapter CreateTradingAdapter(string endpoint)
        {
            return new BinanceAPI.Business.BinanceStreamConnectionAdapter(endpoint, debugLogger, 낙.VendorConstants.SerializerSettings);
        }

        /// <summary>
        /// The request uses normal priority, and the error output is discarded, so the context
        /// receives only whatever result GetResult returns.
        /// </summary>
        private BinanceAPI.Models.MarketData.BinanceTicker[] GetTickers(CancellationToken token)
        {
            var result = BinanceResponseExtensions.GetResult(marketDataApiClient.GetTickersAsync(BinanceAPI.Clients.Models.ApiLimits.BinanceRequestPriority.Normal, token), out BinanceAPI.Models.BinanceError _);

            return result;
        }

        private BinanceAPI.Models.MarketData.BinanceSymbolPriceTicker[] GetPriceTickers(CancellationToken token)
        {
            var result = BinanceResponseExtensions.GetResult(marketDataApiClient.GetPriceTickersAsync(BinanceAPI.Clients.Models.ApiLimits.BinanceRequestPriority.Normal, token), out BinanceAPI.Models.BinanceError _);

            return result;
        }
    }
}
