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
    /// Connection builder for coin-margined futures. Each override fills one part of the shared
    /// state and returns this, so the steps can be chained.
    /// </summary>
    class CoinFuturesVendorBuilder : UsdtFuturesVendorBuilder
    {
        /// <summary>The live COIN-M endpoints (hidden strings); a run can point the connection at another server here.</summary>
        internal static new string RestEndpoint { get; set; } = a.co.냎냘();

        internal static new string WssEndpoint { get; set; } = a.co.냎낳();

        /// <summary>The live portfolio-margin trading endpoints (hidden strings), settable as the COIN-M ones are.</summary>
        internal static string PortfolioMarginRestEndpoint { get; set; } = a.co.냎넁();

        internal static string PortfolioMarginWssEndpoint { get; set; } = a.co.냎냧();

        public CoinFuturesVendorBuilder(IList<SettingItem> settings) : base(settings)
        {
        }

        public override 낙.VendorBuilder 낿()
        {
            base.낿();

            // Testnet wins over portfolio margin. When both flags are set, the portfolio-margin
            // endpoints are never used.
            if (this.낒냺낵.IsTestnet)
            {
                this.낒냺낵.BaseMarketDataRestEndpoint = a.co.냎냚();
                this.낒냺낵.BaseTradingRestEndpoint = a.co.냎냚();
                this.낒냺낵.BaseMarketDataWssEndpoint = a.co.냎냺();
                this.낒냺낵.BaseTradingWssEndpoint = a.co.냎냺();
            }

            else if (this.낒냺낵.IsPortfolioMargin)
            {
                this.낒냺낵.BaseMarketDataRestEndpoint = RestEndpoint;
                this.낒냺낵.BaseTradingRestEndpoint = PortfolioMarginRestEndpoint;
                this.낒냺낵.BaseMarketDataWssEndpoint = WssEndpoint;
                // Portfolio margin uses one trading stream endpoint when the connection type
                // matches that value and another otherwise. Market data always stays on its own
                // stream endpoint.
                this.낒냺낵.BaseTradingWssEndpoint = this.낒냺낵.ConnectionType == a.co.냤() ? WssEndpoint : PortfolioMarginWssEndpoint;
            }

            else
            {
                // In this branch a setting can still route everything to test endpoints, even
                // though IsTestnet is false. A missing setting defaults to false, which means live
                // endpoints.
                var isTestnet = this.낒냺넊.GetValueOrDefault<bool>(false, a.co.넑(), a.co.낳());

                this.낒냺낵.BaseMarketDataRestEndpoint = isTestnet ? a.co.냎냈() : RestEndpoint;
                this.낒냺낵.BaseTradingRestEndpoint = isTestnet ? a.co.냎냈() : RestEndpoint;
                this.낒냺낵.BaseMarketDataWssEndpoint = isTestnet ? a.co.냎낛() : WssEndpoint;
                this.낒냺낵.BaseTradingWssEndpoint = isTestnet ? a.co.냎낛() : WssEndpoint;
            }

            return this;
        }

        public override 낙.VendorBuilder 낒()
        {
            base.낒();

            this.낒냺냜.FeedName = a.co.냎냫();
            // Past market data is loaded for up to 190 days back.
            this.낒냺냜.HistoryLoadingPeriod = TimeSpan.FromDays(190);
            // Portfolio margin loads user trades in one-day windows. Every other mode loads them
            // with no window limit.
            this.낒냺냜.UserTradesLoadingPeriod = this.낒냺낵.IsPortfolioMargin ? TimeSpan.FromDays(1) : Timeout.InfiniteTimeSpan;
            this.낒냺냜.OrdersHistoryPerRequestLimit = 100;
            // The events route exists only for portfolio margin and is null otherwise. The
            // portfolio balance calculator in 냭 receives this value.
            this.낒냺냜.EventsRoute = this.낒냺낵.IsPortfolioMargin ? a.co.냎넀() : null;

            return this;
        }

        public override 낙.VendorBuilder 넌()
        {
            // Both stream managers get the same limits: 50 subscriptions per connection and 200
            // requests per second (the stream manager sets no cap on connections).
            this.낒냺낡 = new StreamConnectionManagerLimits(maxRequestsPerSecond: 200, maxStreamsPerConnector: 50, subscriptionsStep: 50);
            this.낒냺낲 = new StreamConnectionManagerLimits(maxRequestsPerSecond: 200, maxStreamsPerConnector: 50, subscriptionsStep: 50);

            return this;
        }

        public override 낙.VendorBuilder 낰()
        {
            this.낒냺낓 = BinanceApiLimiter.Create(a.co.냎날(), BinanceApiLimitsRule.CoinFutures);
            // The trading limiter follows the portfolio-margin rule only when that mode is on.
            // Otherwise it shares the coin-futures rule with the market data limiter.
            this.낒냺낻 = this.낒냺낵.IsPortfolioMargin ? BinanceApiLimiter.Create(a.co.냎낵(), BinanceApiLimitsRule.PortfolioMargin) : BinanceApiLimiter.Create(a.co.냎날(), BinanceApiLimitsRule.CoinFutures);

            return this;
        }

        public override 낙.VendorBuilder 낣()
        {
            // The market data client uses a fixed API key, not the user's key, and is rate-limited
            // by the market data limiter.
            this.낒냺냐 = new BinanceCoinMFuturesMarketDataClient(new BinanceClientConfig()
            {
                BaseRestEndpoint = this.낒냺낵.BaseMarketDataRestEndpoint,
                ApiKey = a.co.냎남(),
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

            // Both clients are cast to the shared interface so the ternary has one result type.
            this.낒냺냝 = this.낒냺낵.IsPortfolioMargin 
                ? new BinanceCoinMFuturesPortfolioTradingClient(clientConfig, this.낒냺낻, this.낒냺났) as IBinanceTradingClient
                : new BinanceCoinMFuturesTradingClient(clientConfig, this.낒냺낻, this.낒냺났) as IBinanceTradingClient;

            return this;
        }

        public override 낙.VendorBuilder 냬()
        {
            base.냬();

            this.낒냺냻.VendorName = a.co.낛();

            return this;
        }

        public override 낙.VendorBuilder 납()
        {
            // Portfolio margin swaps in its own account worker and close-order worker. All other
            // factory behaviour stays the same.
            this.낒냺냁 = new CoinFuturesOrderFactory(this.낒냺냻)
            {
                AccountWorker = this.낒냺낵.IsPortfolioMargin ?
                    (IBinanceFactoryWorker<낙.VendorContext, MessageAccount>)new PortfolioMarginAccountCreator() :
                    new BinanceFactoryAccountWorker(),
                CloseOrderWorker = this.낒냺낵.IsPortfolioMargin ? new BinanceClosePositionOrderWorker(this.낒냺냻) : new BinanceCloseOrderWorker(this.낒냺냻),
            };

            return this;
        }

        public override 낙.VendorBuilder 냂()
        {
            this.낒냺냠 = new TradingPlatform.DataLayer.ExternalMarketDataVendor.ExternalMarketDataVendor()
            {
                MaxNativeTicksLoadingPeriod = TimeSpan.FromHours(1),
                AllowCalculateQuoteAssetVolumePredicate = _ => false,
            };

            return this;
        }

        public override 낙.VendorBuilder 낤()
        {
            var symbolVendor = new FuturesMarketDataVendor(this.낒냺낶)
            {
                ApiClient = this.낒냺냐,
                Context = this.낒냺냻,
                Factory = this.낒냺냁,
                ExternalMarketDataVendor = this.낒냺냠,
                SymbolFiltrationPredicate = 낒,
                OrderBookProcessorFactory = 냣
            };
            ((IVendor)symbolVendor).Key = a.co.냎냵();

            // A single symbol vendor instance fills all four vendor roles, so those roles share
            // its state.
            this.낒냺낔 = symbolVendor;
            this.낒냺냗 = symbolVendor;
            this.낒냺냩 = symbolVendor;
            this.낒냺냿 = symbolVendor;

            return this;
        }

        public override 낙.VendorBuilder 냭()
        {
            // History loaders and the account vendor are set up only for this connection type. Any
            // other type returns early and leaves them unset.
            if (this.낒냺낵.ConnectionType != a.co.냡())
                return this;

            IBalanceCalculator balanceCalculatorFactory(Symbol symbol, Account account)
            {
                if (!this.낒냺낵.IsPortfolioMargin)
                    return new UmCurrentBalanceCalculator(this.낒냺냻);
                else
                    return new CmCurrentBalanceCalculator(this.낒냺냻, this.낒냺냜.EventsRoute);
            }

            // Account history is never requested from more than 180 days before now. For example,
            // a start time of 0 is raised to now minus 15,552,000,000 ms.
            long reserveHistoryTimeMs = (long)TimeSpan.FromDays(180).TotalMilliseconds;

            낙.낙냫<BinanceAccountTrade> accountTradesLoader = (symbol, startTime, endTime, cancellationToken) =>
            {
                // The request is cancelled either when the connection closes or by the caller's
                // token, whichever comes first.
                var welvanix = CancellationTokenSource.CreateLinkedTokenSource(this.낒냺냻.ConnectionCancellation, cancellationToken);
                // Clamps the start time to the 180-day reserve. The end time is not passed on to
                // the query.
                startTime = Math.Max(startTime, Core.Instance.TimeUtils.DateTimeUtcNow.ToUnixMilliseconds() - reserveHistoryTimeMs);

                var task = this.낒냺냝.GetAccountTradesAsync(new BinanceAccountTradesQueryParams()
                {
                    Symbol = symbol,
                    StartTime = startTime,
                    Limit = this.낒냺냜.UserTradesPerRequestLimit
                },
                BinanceRequestPriority.Normal, welvanix.Token);

                // The linked source is disposed once the task finishes, whatever the outcome.
                // CancellationToken.None makes sure this continuation always runs.
                task.ContinueWith(_ => welvanix.Dispose(), CancellationToken.None);

                return task;
            };

            낙.낙냫<BinanceOrder> accountOrdersLoader = (symbol, startTime, endTime, cancellationToken) =>
            {
                var welvanix = CancellationTokenSource.CreateLinkedTokenSource(this.낒냺냻.ConnectionCancellation, cancellationToken);
                startTime = Math.Max(startTime, Core.Instance.TimeUtils.DateTimeUtcNow.ToUnixMilliseconds() - reserveHistoryTimeMs);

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

            this.낒냺낫 = new BinanceOrderVendor(this.낒냺낾)
            {
                ApiClient = this.낒냺냝,
                Context = this.낒냺냻,
                Factory = this.낒냺냁,
                SymbolVendor = this.낒냺낔,
                AccountCalculator = new CoinMarginedMarginCalculator(this.낒냺냻),
                BalanceCalculatorFactory = new BalanceCalculatorFactory(balanceCalculatorFactory),
                AccountTradesLoadingStrategy = this.낒냺냜.AllowLoadUserTradesHistory ? new 낙.SymbolHistoryLoader<BinanceAccountTrade>(this.낒냺냻, accountTradesLoader, this.낒냺냜.UserTradesPerRequestLimit) : null,
                AccountOrdersLoadingStrategy = this.낒냺냜.AllowLoadUserOrdersHistory ? new 낙.SymbolHistoryLoader<BinanceOrder>(this.낒냺냻, accountOrdersLoader, this.낒냺냜.OrdersHistoryPerRequestLimit) : null,
                AccountStreamProcessor = this.낒냺냱
            };

            return this;
        }
    }
}
