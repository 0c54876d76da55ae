/*
 * Builds a connection to COIN-margined futures by running the USDT futures builder's setup steps
 * with its own values in place of the base ones. Connection info comes first: it chooses one of
 * three endpoint sets, testnet, portfolio margin or standard. The limiters, API clients, factory,
 * market data vendor and trading vendor built after it all read those endpoints and the
 * IsPortfolioMargin flag. Every Init method returns the builder for chaining, and each reads
 * fields that earlier steps wrote, so the steps must run in order: connection info, settings,
 * limiters, clients, context, factory, then vendors.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using BinanceAPI.Clients.Abstractions;
using BinanceAPI.Clients.Business;
using BinanceAPI.Clients.Models.ApiLimits;
using BinanceAPI.Clients;
using BinanceAPI.Clients.Models;
using BinanceAPI.QueryParams;
using BinanceAPI.Models.Trading;
using BinanceAPI;
using StreamConnectionManager.Abstractions;
using StreamConnectionManager.Business;
using StreamConnectionManager.Models;
using BinanceVendor.Business;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using BinanceVendor.Business.Factories.Workers;

namespace 낗
{
    /// <summary>
    /// Only InitConnectionInfo, InitVendorSettings and InitContext call the base step first; every
    /// other override here replaces the base step entirely.
    /// </summary>
    class CoinFuturesVendorBuilder : UsdtFuturesVendorBuilder
    {
        /// <summary>The live COIN-M endpoints (hidden strings); a run can point the connection at another server here.</summary>
        internal static new string RestEndpoint { get; set; } = a.co.냎냘();

        /// <summary>
        /// Static and read again each time InitConnectionInfo runs, so a changed value affects only
        /// builders initialised after the change.
        /// </summary>
        internal static new string WssEndpoint { get; set; } = a.co.냎낳();

        /// <summary>The live portfolio-margin trading endpoints (hidden strings), settable as the COIN-M ones are.</summary>
        internal static string PortfolioMarginRestEndpoint { get; set; } = a.co.냎넁();

        internal static string PortfolioMarginWssEndpoint { get; set; } = a.co.냎냧();

        public CoinFuturesVendorBuilder(IList<SettingItem> settings) : base(settings)
        {
        }

        public override 낙.VendorBuilder InitConnectionInfo()
        {
            base.InitConnectionInfo();

            // IsTestnet is checked before IsPortfolioMargin, so a testnet connection gets testnet
            // endpoints even when portfolio margin is also set.
            if (this.connectionInfo.IsTestnet)
            {
                // Testnet shares one REST value between market data and trading, and one WebSocket
                // value between both streams.
                this.connectionInfo.BaseMarketDataRestEndpoint = a.co.냎냚();
                this.connectionInfo.BaseTradingRestEndpoint = a.co.냎냚();
                this.connectionInfo.BaseMarketDataWssEndpoint = a.co.냎냺();
                this.connectionInfo.BaseTradingWssEndpoint = a.co.냎냺();
            }

            else if (this.connectionInfo.IsPortfolioMargin)
            {
                // Under portfolio margin, market data still goes to the COIN-M endpoints and only
                // trading moves to the portfolio-margin ones.
                this.connectionInfo.BaseMarketDataRestEndpoint = RestEndpoint;
                this.connectionInfo.BaseTradingRestEndpoint = PortfolioMarginRestEndpoint;
                this.connectionInfo.BaseMarketDataWssEndpoint = WssEndpoint;
                // The trading stream stays on the COIN-M socket only for the one connection type
                // compared here; any other type uses the portfolio-margin socket.
                this.connectionInfo.BaseTradingWssEndpoint = this.connectionInfo.ConnectionType == a.co.냤() ? WssEndpoint : PortfolioMarginWssEndpoint;
            }

            else
            {
                // Reads a boolean setting that defaults to false when it is absent; when true, the
                // fixed values below replace all four configured endpoints.
                var isTestnet = this.settingItems.GetValueOrDefault<bool>(false, a.co.넑(), a.co.낳());

                this.connectionInfo.BaseMarketDataRestEndpoint = isTestnet ? a.co.냎냈() : RestEndpoint;
                this.connectionInfo.BaseTradingRestEndpoint = isTestnet ? a.co.냎냈() : RestEndpoint;
                this.connectionInfo.BaseMarketDataWssEndpoint = isTestnet ? a.co.냎낛() : WssEndpoint;
                this.connectionInfo.BaseTradingWssEndpoint = isTestnet ? a.co.냎낛() : WssEndpoint;
            }

            return this;
        }

        public override 낙.VendorBuilder InitVendorSettings()
        {
            base.InitVendorSettings();

            this.vendorSettings.FeedName = a.co.냎냫();
            // The base settings are kept, and these lines overwrite only the fields named here;
            // 190 days bounds how far back history is loaded.
            this.vendorSettings.HistoryLoadingPeriod = TimeSpan.FromDays(190);
            // Portfolio margin loads user trades for one day only; other accounts get
            // Timeout.InfiniteTimeSpan, which is the -1 ms value.
            this.vendorSettings.UserTradesLoadingPeriod = this.connectionInfo.IsPortfolioMargin ? TimeSpan.FromDays(1) : Timeout.InfiniteTimeSpan;
            // Also caps each page of the orders loader in InitTradingVendor at 100 orders.
            this.vendorSettings.OrdersHistoryPerRequestLimit = 100;
            // The events route exists only for portfolio margin and is null otherwise. The
            // portfolio balance calculator in InitTradingVendor receives this value.
            this.vendorSettings.EventsRoute = this.connectionInfo.IsPortfolioMargin ? a.co.냎넀() : null;

            return this;
        }

        public override 낙.VendorBuilder InitStreamLimits()
        {
            // Both stream managers get the same limits: 50 subscriptions per connection and 200
            // requests per second (the stream manager sets no cap on connections).
            this.marketDataLimits = new StreamConnectionManagerLimits(maxRequestsPerSecond: 200, maxStreamsPerConnector: 50, subscriptionsStep: 50);
            this.tradingLimits = new StreamConnectionManagerLimits(maxRequestsPerSecond: 200, maxStreamsPerConnector: 50, subscriptionsStep: 50);

            return this;
        }

        public override 낙.VendorBuilder InitApiLimiters()
        {
            // The base step is not called, so both limiters are built only here; market data
            // always follows the COIN-M rule set.
            this.marketDataApiLimiter = BinanceApiLimiter.Create(a.co.냎날(), BinanceApiLimitsRule.CoinFutures);
            // Trading switches to the portfolio-margin rule set when IsPortfolioMargin is set, so
            // the trading client built later is throttled by the limits of the server it calls.
            this.tradingApiLimiter = this.connectionInfo.IsPortfolioMargin ? BinanceApiLimiter.Create(a.co.냎낵(), BinanceApiLimitsRule.PortfolioMargin) : BinanceApiLimiter.Create(a.co.냎날(), BinanceApiLimitsRule.CoinFutures);

            return this;
        }

        public override 낙.VendorBuilder InitMarketDataApiClient()
        {
            // Needs InitConnectionInfo and InitApiLimiters to have run first. This client gets a
            // fixed API key and no secret key, and request times come from the platform's clock.
            this.marketDataApiClient = new BinanceCoinMFuturesMarketDataClient(new BinanceClientConfig()
            {
                BaseRestEndpoint = this.connectionInfo.BaseMarketDataRestEndpoint,
                ApiKey = a.co.냎남(),
                UtcDateTimeFunc = () => Core.Instance.TimeUtils.DateTimeUtcNow,
                SerializerSettings = 낙.VendorConstants.SerializerSettings,
            },
            this.marketDataApiLimiter,
            this.debugLogger);

            return this;
        }

        public override 낙.VendorBuilder InitTradingApiClient()
        {
            var clientConfig = new BinanceClientConfig()
            {
                BaseRestEndpoint = this.connectionInfo.BaseTradingRestEndpoint,
                ApiKey = this.connectionInfo.ApiKey,
                SecretKey = this.connectionInfo.SecretKey,
                UtcDateTimeFunc = () => Core.Instance.TimeUtils.DateTimeUtcNow,
                SerializerSettings = 낙.VendorConstants.SerializerSettings,
            };

            // The casts give both branches of the conditional the common IBinanceTradingClient
            // type; without them the two concrete client classes would not unify.
            this.tradingApiClient = this.connectionInfo.IsPortfolioMargin 
                ? new BinanceCoinMFuturesPortfolioTradingClient(clientConfig, this.tradingApiLimiter, this.debugLogger) as IBinanceTradingClient
                : new BinanceCoinMFuturesTradingClient(clientConfig, this.tradingApiLimiter, this.debugLogger) as IBinanceTradingClient;

            return this;
        }

        public override 낙.VendorBuilder InitContext()
        {
            base.InitContext();

            this.context.VendorName = a.co.낛();

            return this;
        }

        public override 낙.VendorBuilder InitFactory()
        {
            // The account worker and the close-order worker both depend on portfolio margin, and
            // the cast again gives the conditional a common type.
            this.factory = new CoinFuturesOrderFactory(this.context)
            {
                AccountWorker = this.connectionInfo.IsPortfolioMargin ?
                    (IBinanceFactoryWorker<낙.VendorContext, MessageAccount>)new PortfolioMarginAccountCreator() :
                    new BinanceFactoryAccountWorker(),
                CloseOrderWorker = this.connectionInfo.IsPortfolioMargin ? new BinanceClosePositionOrderWorker(this.context) : new BinanceCloseOrderWorker(this.context),
            };

            return this;
        }

        public override 낙.VendorBuilder InitExternalVendor()
        {
            // Native ticks load in windows of at most one hour, and the predicate returns false
            // for every symbol, so quote asset volume is never computed.
            this.externalMarketDataVendor = new TradingPlatform.DataLayer.ExternalMarketDataVendor.ExternalMarketDataVendor()
            {
                MaxNativeTicksLoadingPeriod = TimeSpan.FromHours(1),
                AllowCalculateQuoteAssetVolumePredicate = _ => false,
            };

            return this;
        }

        public override 낙.VendorBuilder InitSymbolVendor()
        {
            // Needs the market data client, context and factory built first; only contracts that
            // pass IsContractActive are listed.
            var symbolVendor = new FuturesMarketDataVendor(this.marketDataConfig)
            {
                ApiClient = this.marketDataApiClient,
                Context = this.context,
                Factory = this.factory,
                ExternalMarketDataVendor = this.externalMarketDataVendor,
                SymbolFiltrationPredicate = IsContractActive,
                OrderBookProcessorFactory = CreateFuturesOrderBookProvider
            };
            ((IVendor)symbolVendor).Key = a.co.냎냵();

            // One object serves as symbol, history, quote and volume analysis vendor, so all four
            // share its cache and state.
            this.symbolVendor = symbolVendor;
            this.historyVendor = symbolVendor;
            this.quoteVendor = symbolVendor;
            this.volumeAnalysisVendor = symbolVendor;

            return this;
        }

        public override 낙.VendorBuilder InitTradingVendor()
        {
            // For any other connection type this returns without setting tradingVendor.
            if (this.connectionInfo.ConnectionType != a.co.냡())
                return this;

            // The factory ignores symbol and account. Because this.vendorSettings is read each
            // time the factory is called, it picks up the EventsRoute in force at that moment.
            IBalanceCalculator balanceCalculatorFactory(Symbol symbol, Account account)
            {
                if (!this.connectionInfo.IsPortfolioMargin)
                    return new UmCurrentBalanceCalculator(this.context);
                else
                    return new CmCurrentBalanceCalculator(this.context, this.vendorSettings.EventsRoute);
            }

            // 180 days is 15,552,000,000 ms.
            long reserveHistoryTimeMs = (long)TimeSpan.FromDays(180).TotalMilliseconds;

            // The linked source cancels the request when either the connection or the caller
            // cancels. startTime is raised to no earlier than 180 days ago: with now at T ms, a
            // startTime of 0 becomes T − 15,552,000,000. endTime is not sent.
            낙.SymbolHistoryRequest<BinanceAccountTrade> accountTradesLoader = (symbol, startTime, endTime, cancellationToken) =>
            {
                var cts = CancellationTokenSource.CreateLinkedTokenSource(this.context.ConnectionCancellation, cancellationToken);
                startTime = Math.Max(startTime, Core.Instance.TimeUtils.DateTimeUtcNow.ToUnixMilliseconds() - reserveHistoryTimeMs);

                var task = this.tradingApiClient.GetAccountTradesAsync(new BinanceAccountTradesQueryParams()
                {
                    Symbol = symbol,
                    StartTime = startTime,
                    Limit = this.vendorSettings.UserTradesPerRequestLimit
                },
                BinanceRequestPriority.Normal, cts.Token);

                // Frees the linked source once the request ends in any state; passing
                // CancellationToken.None means the continuation itself cannot be cancelled. The
                // original task, not the continuation, is returned, so callers see its result or
                // fault.
                task.ContinueWith(_ => cts.Dispose(), CancellationToken.None);

                return task;
            };

            // Works the same way as the trades loader, with the same 180-day floor, but fetches
            // orders and uses OrdersHistoryPerRequestLimit for the page size.
            낙.SymbolHistoryRequest<BinanceOrder> accountOrdersLoader = (symbol, startTime, endTime, cancellationToken) =>
            {
                var cts = CancellationTokenSource.CreateLinkedTokenSource(this.context.ConnectionCancellation, cancellationToken);
                startTime = Math.Max(startTime, Core.Instance.TimeUtils.DateTimeUtcNow.ToUnixMilliseconds() - reserveHistoryTimeMs);

                var task = this.tradingApiClient.GetAllOrdersAsync(new BinanceOrdersQueryParams()
                {
                    Symbol = symbol,
                    StartTime = startTime,
                    Limit = this.vendorSettings.OrdersHistoryPerRequestLimit
                },
                BinanceRequestPriority.Normal, cts.Token);

                task.ContinueWith(_ => cts.Dispose(), CancellationToken.None);

                return task;
            };

            // Needs the trading client, factory, symbol vendor and account stream processor built
            // first. Each history strategy stays null unless its setting allows that history to
            // load.
            this.tradingVendor = new BinanceOrderVendor(this.tradingConfig)
            {
                ApiClient = this.tradingApiClient,
                Context = this.context,
                Factory = this.factory,
                SymbolVendor = this.symbolVendor,
                AccountCalculator = new CoinMarginedMarginCalculator(this.context),
                BalanceCalculatorFactory = new BalanceCalculatorFactory(balanceCalculatorFactory),
                AccountTradesLoadingStrategy = this.vendorSettings.AllowLoadUserTradesHistory ? new 낙.SymbolHistoryLoader<BinanceAccountTrade>(this.context, accountTradesLoader, this.vendorSettings.UserTradesPerRequestLimit) : null,
                AccountOrdersLoadingStrategy = this.vendorSettings.AllowLoadUserOrdersHistory ? new 낙.SymbolHistoryLoader<BinanceOrder>(this.context, accountOrdersLoader, this.vendorSettings.OrdersHistoryPerRequestLimit) : null,
                AccountStreamProcessor = this.accountStreamProcessor
            };

            return this;
        }
    }
}
