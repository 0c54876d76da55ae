/*
 * Builds a spot-margin connection on top of the spot builder, with a separate path for portfolio
 * margin at almost every step. Portfolio margin changes the trading stream endpoint, stream
 * adapter, limiter rules, trading client and user-data stream. Plain margin instead uses a margin
 * account stream adapter and a margin user-data stream. The trading step creates one
 * max-borrowable provider and shares it with the factory, every balance calculator and the trading
 * vendor.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using BinanceAPI.Clients.Abstractions;
using BinanceAPI.Clients.Business;
using BinanceAPI.Clients.Models.ApiLimits;
using BinanceAPI.Clients;
using BinanceAPI.Clients.Models;
using BinanceAPI.QueryParams;
using BinanceAPI.Business;
using BinanceAPI;
using StreamConnectionManager.Abstractions;
using StreamConnectionManager.Business;
using StreamConnectionManager.Models;
using BinanceVendor.Business;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using BinanceVendor.Business.Factories.Workers;
using BinanceAPI.Models.Trading;
using System.Collections.Concurrent;

namespace 낗
{
    /// <summary>
    /// Only InitConnectionInfo, InitStreamAdapterFactories, InitApiLimiters and InitContext call
    /// the base step first; the other overrides replace the base step.
    /// </summary>
    class MarginVendorBuilder : SpotVendorBuilder
    {
        public MarginVendorBuilder(IList<SettingItem> settings) : base(settings)
        {
        }

        public override 낙.VendorBuilder InitConnectionInfo()
        {
            base.InitConnectionInfo();

            // After the spot endpoints are set, portfolio margin redirects the trading socket for
            // every connection type except the one compared here.
            if (this.connectionInfo.IsPortfolioMargin && this.connectionInfo.ConnectionType != a.co.냤())
                this.connectionInfo.BaseTradingWssEndpoint = a.co.냎냧();

            return this;
        }

        public override 낙.VendorBuilder InitStreamAdapterFactories()
        {
            base.InitStreamAdapterFactories();

            // Portfolio margin uses the plain stream adapter; plain margin uses the margin account
            // adapter, which also receives the secret key.
            if (this.connectionInfo.IsPortfolioMargin)
                this.tradingAdapterFactory = new StreamAdapterFactory(this.CreateStreamAdapter);
            else
                this.tradingAdapterFactory = new StreamAdapterFactory(CreateMarginAccountStreamAdapter);

            return this;
        }

        public override 낙.VendorBuilder InitApiLimiters()
        {
            base.InitApiLimiters();

            // Under portfolio margin the base trading limiter is replaced by one that applies four
            // rule sets together: portfolio margin, spot, margin per IP and margin per user.
            if (this.connectionInfo.IsPortfolioMargin)
                this.tradingApiLimiter = BinanceApiLimiter.Create(a.co.냎낵(), BinanceApiLimitsRule.PortfolioMargin, BinanceApiLimitsRule.Spot, BinanceApiLimitsRule.MarginIP, BinanceApiLimitsRule.MarginUserId);

            return this;
        }

        public override 낙.VendorBuilder InitMarketDataApiClient()
        {
            // Uses DefaultApiKey, a property that subclasses can override, instead of the user's
            // key, and passes no secret key.
            this.marketDataApiClient = new BinanceMarginMarketDataClient(new BinanceClientConfig()
            {
                BaseRestEndpoint = this.connectionInfo.BaseMarketDataRestEndpoint,
                ApiKey = DefaultApiKey,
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

            // The interface casts give both branches of the conditional the common
            // IBinanceTradingClient type.
            this.tradingApiClient = this.connectionInfo.IsPortfolioMargin
                ? new BinancePortfolioMarginTradingClient(clientConfig, this.tradingApiLimiter, this.debugLogger) as IBinanceTradingClient
                : new BinanceMarginTradingClient(clientConfig, this.tradingApiLimiter, this.debugLogger) as IBinanceTradingClient;

            return this;
        }

        public override 낙.VendorBuilder InitContext()
        {
            base.InitContext();

            this.context.VendorName = a.co.냩();

            return this;
        }

        public override 낙.VendorBuilder InitFactory()
        {
            // Both workers are the same for portfolio margin and plain margin; the max-borrowable
            // provider is attached later in InitTradingVendor.
            this.factory = new MarginMessageFactory(this.context)
            {
                AccountWorker = new MarginAccountMessageFactory(),
                CloseOrderWorker = new BinanceCloseOrderWorker(this.context),
            };

            return this;
        }

        public override 낙.VendorBuilder InitAccountStreamProcessor()
        {
            // Needs tradingApiClient built first; portfolio margin uses a listen-key user-data
            // stream, and plain margin uses the margin stream over the margin client interface.
            if (this.connectionInfo.IsPortfolioMargin)
                this.accountStreamProcessor = new SpotListenKeyUserDataStream((IBinanceTradingClient)this.tradingApiClient, this.context, this.tradingConfig);
            else
                this.accountStreamProcessor = new MarginUserDataStream(this.tradingApiClient as IBinanceMarginTradingClient, this.tradingConfig);

            return this;
        }

        public override 낙.VendorBuilder InitExternalVendor()
        {
            this.externalMarketDataVendor = new TradingPlatform.DataLayer.ExternalMarketDataVendor.ExternalMarketDataVendor()
            {
                MaxNativeTicksLoadingPeriod = TimeSpan.FromHours(1),
                AllowCalculateQuoteAssetVolumePredicate = _ => true,
            };

            return this;
        }

        public override 낙.VendorBuilder InitSymbolVendor()
        {
            var symbolVendor = new MarginMarketDataVendor(this.marketDataConfig)
            {
                ApiClient = this.marketDataApiClient,
                Context = this.context,
                Factory = this.factory,
                ExternalMarketDataVendor = this.externalMarketDataVendor,
                SymbolFiltrationPredicate = IsMarginSymbol,
                OrderBookProcessorFactory = CreateOrderBookProvider
            };
            ((IVendor)symbolVendor).Key = a.co.냎냵();

            this.symbolVendor = symbolVendor;
            this.historyVendor = symbolVendor;
            this.quoteVendor = symbolVendor;
            this.volumeAnalysisVendor = symbolVendor;

            return this;
        }

        public override 낙.VendorBuilder InitTradingVendor()
        {
            if (this.connectionInfo.ConnectionType != a.co.냡())
                return this;

            // The provider is tied to the connection's cancellation token; the ?. skips attaching
            // it when the factory is not a MarginMessageFactory.
            var benifit = new BinanceMaxBorrowableProvider(this.tradingApiClient as IBinanceMarginTradingClient, this.context.ConnectionCancellation);
            (this.factory as MarginMessageFactory)?.SetMaxBorrowableProvider(benifit);

            IBalanceCalculator balanceCalculatorFactory(Symbol symbol, Account account)
            {
                // A new calculator is created on each call, but every one of them shares the
                // connection cache and the single provider created above.
                return new 낙.MarginBalanceCalculator(this.context.Cache, benifit);
            }


            // Unlike the COIN-M loaders, startTime is passed through without a 180-day floor, and
            // endTime is not sent.
            낙.SymbolHistoryRequest<BinanceAccountTrade> accountTradesLoader = (symbol, startTime, endTime, cancellationToken) =>
            {
                var cts = CancellationTokenSource.CreateLinkedTokenSource(this.context.ConnectionCancellation, cancellationToken);

                var task = this.tradingApiClient.GetAccountTradesAsync(new BinanceAccountTradesQueryParams()
                {
                    Symbol = symbol,
                    StartTime = startTime,
                    Limit = this.vendorSettings.UserTradesPerRequestLimit
                },
                BinanceRequestPriority.Normal, cts.Token);

                // Disposes the linked source when the request ends in any state, and the original
                // task is returned to the caller.
                task.ContinueWith(_ => cts.Dispose(), CancellationToken.None);

                return task;
            };

            낙.SymbolHistoryRequest<BinanceOrder> accountOrdersLoader = (symbol, startTime, endTime, cancellationToken) =>
            {
                var cts = CancellationTokenSource.CreateLinkedTokenSource(this.context.ConnectionCancellation, cancellationToken);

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

            // The same provider goes to the vendor, so the vendor, factory and balance calculators
            // all share one borrowable source.
            this.tradingVendor = new BinanceMarginVendor(this.tradingConfig)
            {
                ApiClient = this.tradingApiClient,
                Context = this.context,
                Factory = this.factory,
                SymbolVendor = this.symbolVendor,
                MaxBorrowableProvider = benifit,
                BalanceCalculatorFactory = new BalanceCalculatorFactory(balanceCalculatorFactory),
                AccountTradesLoadingStrategy = this.vendorSettings.AllowLoadUserTradesHistory ? new 낙.SymbolHistoryLoader<BinanceAccountTrade>(this.context, accountTradesLoader, this.vendorSettings.UserTradesPerRequestLimit) : null,
                AccountOrdersLoadingStrategy = this.vendorSettings.AllowLoadUserOrdersHistory ? new 낙.SymbolHistoryLoader<BinanceOrder>(this.context, accountOrdersLoader, this.vendorSettings.OrdersHistoryPerRequestLimit) : null,
                AccountStreamProcessor = this.accountStreamProcessor
            };

            return this;
        }

        private IStreamConnectionAdapter CreateStreamAdapter(string endpoint) 
        {
            return new BinanceStreamConnectionAdapter(endpoint, this.debugLogger, 낙.VendorConstants.SerializerSettings);
        }

        private IStreamConnectionAdapter CreateMarginAccountStreamAdapter(string endpoint)
        {
            return new BinanceMarginAccountStreamConnectionAdapter(endpoint, this.connectionInfo.SecretKey, this.debugLogger, 낙.VendorConstants.SerializerSettings);
        }
    }
}
