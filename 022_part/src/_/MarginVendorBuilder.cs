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
    /// Connection builder for margin. Endpoints, stream adapters and limiters come from the base
    /// class, and only the portfolio-margin differences are overridden here.
    /// </summary>
    class MarginVendorBuilder : SpotVendorBuilder
    {
        public MarginVendorBuilder(IList<SettingItem> settings) : base(settings)
        {
        }

        public override 낙.VendorBuilder 낿()
        {
            base.낿();

            // Under portfolio margin, the trading stream endpoint is replaced unless the
            // connection type matches that value. This mirrors the coin-futures setup.
            if (this.낒냺낵.IsPortfolioMargin && this.낒냺낵.ConnectionType != a.co.냤())
                this.낒냺낵.BaseTradingWssEndpoint = a.co.냎냧();

            return this;
        }

        public override 낙.VendorBuilder 냶()
        {
            base.냶();

            // Portfolio margin uses the plain stream adapter. Ordinary margin uses the account
            // adapter, which also receives the secret key.
            if (this.낒냺낵.IsPortfolioMargin)
                this.낒냺낢 = new StreamAdapterFactory(this.CreateStreamAdapter);
            else
                this.낒냺낢 = new StreamAdapterFactory(CreateMarginAccountStreamAdapter);

            return this;
        }

        public override 낙.VendorBuilder 낰()
        {
            // The base limiters are created first. Portfolio margin then replaces only the trading
            // limiter, combining the portfolio, spot and both margin rules.
            base.낰();

            if (this.낒냺낵.IsPortfolioMargin)
                this.낒냺낻 = BinanceApiLimiter.Create(a.co.냎낵(), BinanceApiLimitsRule.PortfolioMargin, BinanceApiLimitsRule.Spot, BinanceApiLimitsRule.MarginIP, BinanceApiLimitsRule.MarginUserId);

            return this;
        }

        public override 낙.VendorBuilder 낣()
        {
            this.낒냺냐 = new BinanceMarginMarketDataClient(new BinanceClientConfig()
            {
                BaseRestEndpoint = this.낒냺낵.BaseMarketDataRestEndpoint,
                ApiKey = DefaultApiKey,
                UtcDateTimeFunc = () => Core.Instance.TimeUtils.DateTimeUtcNow,
                SerializerSettings = 낙.낙넊.SerializerSettings,
            },
            this.낒냺낓,
            this.낒냺났);

            return this;
        }

        public override 낙.VendorBuilder 냯()
        {
            var clientConfig = new BinanceClientConfig()
            {
                BaseRestEndpoint = this.낒냺낵.BaseTradingRestEndpoint,
                ApiKey = this.낒냺낵.ApiKey,
                SecretKey = this.낒냺낵.SecretKey,
                UtcDateTimeFunc = () => Core.Instance.TimeUtils.DateTimeUtcNow,
                SerializerSettings = 낙.낙넊.SerializerSettings,
            };

            this.낒냺냝 = this.낒냺낵.IsPortfolioMargin
                ? new BinancePortfolioMarginTradingClient(clientConfig, this.낒냺낻, this.낒냺났) as IBinanceTradingClient
                : new BinanceMarginTradingClient(clientConfig, this.낒냺낻, this.낒냺났) as IBinanceTradingClient;

            return this;
        }

        public override 낙.VendorBuilder 냬()
        {
            base.냬();

            this.낒냺냻.VendorName = a.co.냩();

            return this;
        }

        public override 낙.VendorBuilder 납()
        {
            this.낒냺냁 = new MarginMessageFactory(this.낒냺냻)
            {
                AccountWorker = new MarginAccountMessageFactory(),
                CloseOrderWorker = new BinanceCloseOrderWorker(this.낒냺냻),
            };

            return this;
        }

        public override 낙.VendorBuilder 낷()
        {
            if (this.낒냺낵.IsPortfolioMargin)
                this.낒냺냱 = new SpotListenKeyUserDataStream((IBinanceTradingClient)this.낒냺냝, this.낒냺냻, this.낒냺낾);
            else
                this.낒냺냱 = new MarginUserDataStream(this.낒냺냝 as IBinanceMarginTradingClient, this.낒냺낾);

            return this;
        }

        public override 낙.VendorBuilder 냂()
        {
            this.낒냺냠 = new TradingPlatform.DataLayer.ExternalMarketDataVendor.ExternalMarketDataVendor()
            {
                MaxNativeTicksLoadingPeriod = TimeSpan.FromHours(1),
                AllowCalculateQuoteAssetVolumePredicate = _ => true,
            };

            return this;
        }

        public override 낙.VendorBuilder 낤()
        {
            var symbolVendor = new MarginMarketDataVendor(this.낒냺낶)
            {
                ApiClient = this.낒냺냐,
                Context = this.낒냺냻,
                Factory = this.낒냺냁,
                ExternalMarketDataVendor = this.낒냺냠,
                SymbolFiltrationPredicate = 낭,
                OrderBookProcessorFactory = 난
            };
            ((IVendor)symbolVendor).Key = a.co.냎냵();

            this.낒냺낔 = symbolVendor;
            this.낒냺냗 = symbolVendor;
            this.낒냺냩 = symbolVendor;
            this.낒냺냿 = symbolVendor;

            return this;
        }

        public override 낙.VendorBuilder 냭()
        {
            if (this.낒냺낵.ConnectionType != a.co.냡())
                return this;

            // The max-borrowable provider is shared by the factory, the balance calculators and
            // the account vendor. It is built before them so all three use the same instance.
            var benifit = new BinanceMaxBorrowableProvider(this.낒냺냝 as IBinanceMarginTradingClient, this.낒냺냻.ConnectionCancellation);
            (this.낒냺냁 as MarginMessageFactory)?.낿(benifit);

            IBalanceCalculator balanceCalculatorFactory(Symbol symbol, Account account)
            {
                // Every symbol and account pair gets a new calculator, but they all share the
                // cache and the borrowable provider.
                return new 낙.MarginBalanceCalculator(this.낒냺냻.Cache, benifit);
            }


            // Unlike coin futures, the start time here is passed through without clamping.
            낙.낙냫<BinanceAccountTrade> accountTradesLoader = (symbol, startTime, endTime, cancellationToken) =>
            {
                var welvanix = CancellationTokenSource.CreateLinkedTokenSource(this.낒냺냻.ConnectionCancellation, cancellationToken);

                var task = this.낒냺냝.GetAccountTradesAsync(new BinanceAccountTradesQueryParams()
                {
                    Symbol = symbol,
                    StartTime = startTime,
                    Limit = this.낒냺냜.UserTradesPerRequestLimit
                },
                BinanceRequestPriority.Normal, welvanix.Token);

                task.ContinueWith(_ => welvanix.Dispose(), CancellationToken.None);

                return task;
            };

            낙.낙냫<BinanceOrder> accountOrdersLoader = (symbol, startTime, endTime, cancellationToken) =>
            {
                var welvanix = CancellationTokenSource.CreateLinkedTokenSource(this.낒냺냻.ConnectionCancellation, cancellationToken);

                var task = this.낒냺냝.GetAllOrdersAsync(new BinanceOrdersQueryParams()
                {
                    Symbol = symbol,
                    StartTime = startTime,
                    Limit = this.낒냺냜.OrdersHistoryPerRequestLimit
                },
                BinanceRequestPriority.Normal, welvanix.Token);

                task.ContinueWith(_ => welvanix.Dispose(), CancellationToken.None);

                return task;
            };

            this.낒냺낫 = new BinanceMarginVendor(this.낒냺낾)
            {
                ApiClient = this.낒냺냝,
                Context = this.낒냺냻,
                Factory = this.낒냺냁,
                SymbolVendor = this.낒냺낔,
                MaxBorrowableProvider = benifit,
                BalanceCalculatorFactory = new BalanceCalculatorFactory(balanceCalculatorFactory),
                AccountTradesLoadingStrategy = this.낒냺냜.AllowLoadUserTradesHistory ? new 낙.SymbolHistoryLoader<BinanceAccountTrade>(this.낒냺냻, accountTradesLoader, this.낒냺냜.UserTradesPerRequestLimit) : null,
                AccountOrdersLoadingStrategy = this.낒냺냜.AllowLoadUserOrdersHistory ? new 낙.SymbolHistoryLoader<BinanceOrder>(this.낒냺냻, accountOrdersLoader, this.낒냺냜.OrdersHistoryPerRequestLimit) : null,
                AccountStreamProcessor = this.낒냺냱
            };

            return this;
        }

        private IStreamConnectionAdapter CreateStreamAdapter(string endpoint) 
        {
            return new BinanceStreamConnectionAdapter(endpoint, this.낒냺났, 낙.낙넊.SerializerSettings);
        }

        private IStreamConnectionAdapter CreateMarginAccountStreamAdapter(string endpoint)
        {
            return new BinanceMarginAccountStreamConnectionAdapter(endpoint, this.낒냺낵.SecretKey, this.낒냺났, 낙.낙넊.SerializerSettings);
        }
    }
}
