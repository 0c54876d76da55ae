/*
 * Configures a Binance USDT-margined futures connection by overriding each builder step of
 * VendorAbstract: endpoints, platform settings, rate limiters, stream URL rewriting, REST clients,
 * processors, and the symbol and account vendors. Each step chooses between portfolio-margin,
 * testnet, demo and regular variants from ConnectionInfo and Settings. Later steps read what
 * earlier ones stored: the clients use the endpoints and limiters, the symbol vendor uses the
 * market data client, processor and external vendor, and the account vendor uses the trading
 * client, symbol vendor and TradingPlatformManager, all dereferenced with the null-forgiving
 * operator. The private loaders wrap trading client history calls with a cancellation source
 * linked to the connection, and recovery loading attaches each account trade to its order.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Binance.API.Csharp.Client.Models.Enums;
using BinanceAPI.Clients;
using BinanceAPI.Clients.Abstractions;
using BinanceAPI.Clients.Business;
using BinanceAPI.Clients.Models;
using BinanceAPI.Clients.Models.ApiLimits;
using BinanceAPI.Models.Constants;
using BinanceAPI.Models.MarketData;
using BinanceAPI.Models.Trading;
using BinanceAPI.QueryParams;
using BufferedProcessor;
using StreamConnectionManager.Business;
using StreamConnectionManager.Models;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace BinanceVendor;

/// <summary>
/// Builder for the Binance vendor; every Init override returns this so the steps can be chained.
/// </summary>
class BinanceVendor : VendorAbstract
{
    public BinanceVendor(IList<SettingItem> settings) : base(settings)
    {

    }

    public override VendorBuilder InitRest()
    {
        base.InitRest();

        // Testnet takes priority over portfolio margin: when both flags are set, all four
        // endpoints point to the testnet hosts.
        if (this.ConnectionInfo.IsTestnet)
        {
            this.ConnectionInfo.BaseMarketDataRestEndpoint = Constants.BaseTestnetRestEndpoint;
            this.ConnectionInfo.BaseTradingRestEndpoint = Constants.BaseTestnetRestEndpoint;
            this.ConnectionInfo.BaseMarketDataWssEndpoint = Constants.BaseTestnetWssEndpoint;
            this.ConnectionInfo.BaseTradingWssEndpoint = Constants.BaseTestnetWssEndpoint;
        }
        else if (this.ConnectionInfo.IsPortfolioMargin)
        {
            this.ConnectionInfo.BaseMarketDataRestEndpoint = Constants.BasePmMainnetRestEndpoint;
            this.ConnectionInfo.BaseTradingRestEndpoint = Constants.BasePmTradingRestEndpoint;
            this.ConnectionInfo.BaseMarketDataWssEndpoint = Constants.BasePmMarketWssEndpoint;
            // On a connection whose type equals Constants.StreamType, the trading socket shares
            // the market socket endpoint instead of the separate portfolio-margin trading
            // endpoint.
            this.ConnectionInfo.BaseTradingWssEndpoint = this.ConnectionInfo.ConnectionType == Constants.StreamType ? Constants.BasePmMarketWssEndpoint : Constants.BasePmTradingWssEndpoint;
        }
        else
        {
            // The demo flag is read from the Demo group settings and defaults to false when
            // absent, so only an explicit setting switches all four endpoints to the demo hosts.
            var isDemo = this.Settings.GetValueOrDefault(false, Constants.DemoGroup, Constants.Demo);
            this.ConnectionInfo.BaseMarketDataRestEndpoint = isDemo ? Constants.BaseDemoRestEndpoint : Constants.BasePmMainnetRestEndpoint;
            this.ConnectionInfo.BaseTradingRestEndpoint = isDemo ? Constants.BaseDemoRestEndpoint : Constants.BasePmMainnetRestEndpoint;
            this.ConnectionInfo.BaseMarketDataWssEndpoint = isDemo ? Constants.BaseDemoWssEndpoint : Constants.BasePmMarketWssEndpoint;
            this.ConnectionInfo.BaseTradingWssEndpoint = isDemo ? Constants.BaseDemoWssEndpoint : Constants.BasePmMarketWssEndpoint;
        }

        return this;
    }

    public override VendorBuilder InitConfigurationManagers()
    {
        base.InitConfigurationManagers();

        // Without a TradingPlatformManager none of the platform settings below are applied;
        // InitAccountVendor later dereferences this manager with the null-forgiving operator.
        if (this.TradingPlatformManager is null)
        {
            return this;
        }

        this.TradingPlatformManager.FeedName = Constants.FeedName;
        this.TradingPlatformManager.CommentPattern = Constants.CommentPattern;
        this.TradingPlatformManager.CommentAllowedChars = TradingPlatformConstants.Comment.AllowedChars;
        // Portfolio-margin accounts load user trades in one-day periods, all others in six-day
        // periods.
        this.TradingPlatformManager.UserTradesLoadingPeriod = this.ConnectionInfo.IsPortfolioMargin
            ? TimeSpan.FromDays(1)
            : TimeSpan.FromDays(6);
        this.TradingPlatformManager.HistoryLoadingPeriod = Timeout.InfiniteTimeSpan;
        this.TradingPlatformManager.BrokerId = BrokerSettings.Current.FuturesBrokerId;
        this.TradingPlatformManager.OrderBookDepth = 1000;
        // The events route is set only for portfolio margin and stays null otherwise;
        // CreatePortfolioMarginAccountBalanceCalculator passes it to PmBalanceCalculator.
        this.TradingPlatformManager.EventsRoute = this.ConnectionInfo.IsPortfolioMargin ? Constants.BasePmEventsRestEndpoint : null;

        return this;
    }

    /// <summary>
    /// Replaces both stream limiters with identical limits; the base implementation is not called
    /// here.
    /// </summary>
    public override VendorBuilder InitLimiters()
    {
        this.ApiMarketDataLimiter = new StreamConnectionManagerLimits(10, 100, 200);
        this.ApiNoLimiter = new StreamConnectionManagerLimits(10, 100, 200);

        return this;
    }

    public override VendorBuilder InitStreamConnectionManagerConfigs()
    {
        base.InitStreamConnectionManagerConfigs();

        // Testnet keeps the base stream configs unchanged, so its socket URLs get no stream tag
        // inserted.
        if (this.ConnectionInfo.IsTestnet)
        {
            return this;
        }

        // Each config is copied with a new UrlHandler rather than modified in place; market data
        // URLs get a route derived from the stream key's topic through BinanceStream.GetRoute.
        this.MarketDataConnectionManagerConfig = this.MarketDataConnectionManagerConfig with
        {
            UrlHandler = new UrlHandler((url, streamKey) => BuildStreamUrl(url, BinanceStream.GetRoute(streamKey.Topic)))
        };

        // Portfolio-margin trading streams keep the base URL handler; other trading streams are
        // tagged with Constants.StreamApiUrl.
        if (!this.ConnectionInfo.IsPortfolioMargin)
        {
            this.TradingConnectionManagerConfig = this.TradingConnectionManagerConfig with
            {
                UrlHandler = new UrlHandler((url, streamKey) => BuildStreamUrl(url, Constants.StreamApiUrl))
            };
        }

        return this;
    }

    internal static string BuildStreamUrl(string url, string streamTag)
    {
        if (string.IsNullOrEmpty(streamTag))
        {
            return url;
        }

        var uri = new Uri(url);
        // PathAndQuery always starts with "/", so no separator is added after the tag; Authority
        // includes the port only when it is not the scheme's default.
        var urlWithTag = $"{uri.Scheme}://{uri.Authority}/stream/{streamTag}{uri.PathAndQuery}";

        return urlWithTag;
    }

    /// <summary>
    /// The symbol-info limiter always uses the USDT futures limits, even on portfolio-margin
    /// connections; only the general limiter switches to the portfolio-margin rules.
    /// </summary>
    public override VendorBuilder InitApiLimiters()
    {
        this.ApiSymbolInfoLimiter = BinanceApiLimiter.Create(
            Constants.UsdtFuturesLimitsRestEndpoint,
            [BinanceApiLimitsRule.UsdtFutures]);
        this.ApiLimiter = this.ConnectionInfo.IsPortfolioMargin
            ? BinanceApiLimiter.Create(
                Constants.PmLimitsRestEndpoint,
                [BinanceApiLimitsRule.PortfolioMargin])
            : BinanceApiLimiter.Create(
                Constants.UsdtFuturesLimitsRestEndpoint,
                [BinanceApiLimitsRule.UsdtFutures]);

        return this;
    }

    public override VendorBuilder InitMarketDataApiClient()
    {
        // Market data requests use the constant Constants.ApiKey rather than the user's key, and
        // go through the symbol-info limiter set in InitApiLimiters.
        this.MarketDataApiClient = new BinanceUsdtMFuturesMarketDataClient(
            config: new BinanceClientConfig
            {
                BaseRestEndpoint = this.ConnectionInfo.BaseMarketDataRestEndpoint,
                ApiKey = Constants.ApiKey,
                UtcDateTimeFunc = () => Core.Instance.TimeUtils.DateTimeUtcNow,
                SerializerSettings = TradingPlatformConstants.SerializerSettings
            },
            pickerApiLimiter: this.ApiSymbolInfoLimiter,
            useOrderbookUpdateIdChecking: this.UseOrderbookUpdateIdChecking);

        return this;
    }

    public override VendorBuilder InitTradingApiClient()
    {
        // The user's key and secret are placed in one config shared by whichever trading client is
        // created below.
        var baseApiClientConfig = new BinanceClientConfig
        {
            BaseRestEndpoint = this.ConnectionInfo.BaseTradingRestEndpoint,
            ApiKey = this.ConnectionInfo.ApiKey,
            SecretKey = this.ConnectionInfo.SecretKey,
            UtcDateTimeFunc = () => Core.Instance.TimeUtils.DateTimeUtcNow,
            SerializerSettings = TradingPlatformConstants.SerializerSettings
        };

        // ApiLimiter must already be set by InitApiLimiters; the null-forgiving operator
        // suppresses the check only and does not supply a value.
        this.TradingApiClient = this.ConnectionInfo.IsPortfolioMargin
            ? new BinanceUsdtMFuturesPortfolioTradingClient(
                config: baseApiClientConfig,
                apiLimiter: this.ApiLimiter!,
                useOrderbookUpdateIdChecking: this.UseOrderbookUpdateIdChecking)
            : new BinanceUsdtMFuturesTradingClient(
                config: baseApiClientConfig,
                apiLimiter: this.ApiLimiter!,
                useOrderbookUpdateIdChecking: this.UseOrderbookUpdateIdChecking);

        return this;
    }

    public override VendorBuilder InitContext()
    {
        base.InitContext();

        this.Context.VendorName = Constants.VendorName;

        return this;
    }

    public override VendorBuilder InitProcessors()
    {
        // Portfolio margin selects the Pm account and close-order workers; every other connection
        // gets the base workers.
        this.MarketDataProcessor = new MarketDataProcessor(this.Context)
        {
            AccountWorker = this.ConnectionInfo.IsPortfolioMargin ? new PmMarketDataAccountWorker() : new BaseMarketDataAccountWorker(),
            CloseOrderWorker = this.ConnectionInfo.IsPortfolioMargin ? new PmCloseOrderWorker(this.Context) : new BaseCloseOrderWorker(this.Context),
        };

        return this;
    }

    public override VendorBuilder InitExternalVendor()
    {
        // Native ticks load in periods of at most one hour, and quote asset volume may be
        // calculated for every symbol because the predicate always returns true.
        this.ExternalVendor = new TradingPlatform.DataLayer.ExternalMarketDataVendor.ExternalMarketDataVendor
        {
            MaxNativeTicksLoadingPeriod = TimeSpan.FromHours(1),
            AllowCalculateQuoteAssetVolumePredicate = _ => true
        };

        return this;
    }

    public override VendorBuilder InitSymbolVendor()
    {
        // The market data client, processor and external vendor must already exist, so
        // InitMarketDataApiClient, InitProcessors and InitExternalVendor have to run first.
        this.SymbolVendor = new SymbolVendor(this.MarketDataConnectionManagerConfig)
        {
            ApiClient = this.MarketDataApiClient!,
            Context = this.Context,
            Factory = this.MarketDataProcessor!,
            ExternalMarketDataVendor = this.ExternalVendor!,
            SymbolFiltrationPredicate = this.IsSymbolFiltered,
            OrderBookProcessorFactory = this.CreateOrderBookProcessor
        };
        // One SymbolVendor instance serves as the vendor, the message handler and the stream
        // handler.
        this.Vendor = this.SymbolVendor;
        this.MessageHandler = this.SymbolVendor;
        this.StreamHandler = this.SymbolVendor;
        ((IVendor)this.SymbolVendor).Key = Constants.VendorKey;

        return this;
    }

    public override VendorBuilder InitAccountVendor()
    {
        // The account vendor is built only for trading connection types; on other connection types
        // AccountVendor is left as it was.
        if (this.ConnectionInfo.ConnectionType != Constants.TradingConnectionTypes)
        {
            return this;
        }

        ILoadStrategy<BinanceAccountTrade>? accountTradesLoadingStrategy = null;
        ILoadStrategy<BinanceOrder>? accountOrdersLoadingStrategy = null;

        // A trade loading strategy is created only when trade history loading is allowed;
        // otherwise it stays null and is passed as null to the account vendor.
        if (this.TradingPlatformManager!.AllowLoadUserTradesHistory)
        {
            accountTradesLoadingStrategy = this.ConnectionInfo.IsPortfolioMargin
                ? new PmPeriodTimeLoadStrategy<BinanceAccountTrade>(this.Context, this.LoadAccountTradesAsync, this.TradingPlatformManager.UserTradesPerRequestLimit)
                : new BaseLoadStrategy<BinanceAccountTrade>(this.Context, this.LoadAccountTradesAsync, this.TradingPlatformManager.UserTradesPerRequestLimit);
        }

        if (this.TradingPlatformManager.AllowLoadUserOrdersHistory)
        {
            // Order history always uses the period-time strategy, on portfolio-margin and regular
            // connections alike.
            accountOrdersLoadingStrategy = new PmPeriodTimeLoadStrategy<BinanceOrder>(this.Context, this.LoadOrdersAsync, this.TradingPlatformManager.OrdersHistoryPerRequestLimit);
        }

        this.AccountVendor = new AccountVendor(this.TradingConnectionManagerConfig)
        {
            ApiClient = this.TradingApiClient!,
            Context = this.Context,
            Factory = this.MarketDataProcessor!,
            SymbolVendor = this.SymbolVendor!,
            AccountCalculator = new AccountCalculator(),
            BalanceCalculatorFactory = new BalanceCalculatorFactory(this.CreatePortfolioMarginAccountBalanceCalculator),
            AccountTradesLoadingStrategy = accountTradesLoadingStrategy,
            AccountOrdersLoadingStrategy = accountOrdersLoadingStrategy,
            IsGttAllowed = true,
            AccountStreamProcessor = this.AccountStreamProcessor
        };

        return this;
    }

    /// <summary>
    /// Returns the plain BalanceCalculator on non-portfolio-margin connections and
    /// PmBalanceCalculator with the events route otherwise; the symbol and account arguments are
    /// not used.
    /// </summary>
    private IBalanceCalculator CreatePortfolioMarginAccountBalanceCalculator(Symbol symbol, Account account)
    {
        if (!this.ConnectionInfo.IsPortfolioMargin)
        {
            return new BalanceCalculator(this.Context);
        }

        return new PmBalanceCalculator(this.Context, this.TradingPlatformManager!.EventsRoute);
    }

    /// <summary>
    /// The linked source cancels the request when either the connection is cancelled or the
    /// caller's token fires. The request sends only the symbol, start time and per-request limit;
    /// endTime is not included in the query.
    /// </summary>
    private Task<BinanceResponse<BinanceAccountTrade[]>?> LoadAccountTradesAsync(string symbol, long startTime, long endTime, CancellationToken cancellationToken)
    {
        var tempTokenSource = CancellationTokenSource.CreateLinkedTokenSource(this.Context.ConnectionCancellation, cancellationToken);
        var task = this.TradingApiClient!.GetAccountTradesAsync(
            new BinanceAccountTradesQueryParams
            {
                Symbol = symbol,
                StartTime = startTime,
                Limit = this.TradingPlatformManager!.UserTradesPerRequestLimit
            },
            cancellationToken: tempTokenSource.Token);
        // The continuation is passed CancellationToken.None so it still runs after a cancelled or
        // faulted request and always disposes the linked source.
        _ = task.ContinueWith(_ => tempTokenSource.Dispose(), CancellationToken.None);

        return task;
    }

    /// <summary>
    /// Recovery loader for one period across all symbols: it fetches account trades, loads the
    /// orders of each symbol that appears, and sets each trade's Order, fetching orders one at a
    /// time when the bulk load lacks them.
    /// </summary>
    private Task<BinanceResponse<BinanceAccountTrade[]>?> LoadAccountTradesAsync(long startTime, long endTime, CancellationToken cancellationToken)
    {
        var tempTokenSource = CancellationTokenSource.CreateLinkedTokenSource(this.Context.ConnectionCancellation, cancellationToken);
        // Task.Run receives the linked token, so if it is already cancelled the delegate never
        // starts and the task ends cancelled.
        var task = Task.Run(async () =>
        {
            Core.Instance.Loggers.Log($"{Environment.CurrentManagedThreadId} LoadRecoveryTradesAsync START period {startTime} - {endTime}");

            var accountTradesResponse = await this.TradingApiClient!.GetAccountTradesAsync(
                new BinanceAccountTradesQueryParams
                    {
                        StartTime = startTime, 
                        EndTime = endTime, 
                        Limit = this.TradingPlatformManager!.UserTradesPerRequestLimit
                    },
                cancellationToken: tempTokenSource.Token);

            // A null response, null content or an empty array is returned as is, and no order
            // requests are made.
            if (accountTradesResponse?.Content is null || !accountTradesResponse.Content.Any())
            {
                Core.Instance.Loggers.Log(
                    $"{Environment.CurrentManagedThreadId} LoadRecoveryTradesAsync END period {startTime} - {endTime}. Empty or null accountTradesResponse.");

                return accountTradesResponse;
            }
            Core.Instance.Loggers.Log($"{Environment.CurrentManagedThreadId} LoadRecoveryTradesAsync period {startTime} - {endTime} account trades count {accountTradesResponse.Content.Length}, orders request...");

            // Orders are requested once per distinct symbol; for example, trades on A, A and B
            // cause two GetAllOrders calls, for A and then B, run one after another.
            var symbols = accountTradesResponse.Content.Select(x => x.Symbol).Distinct().ToArray();
            var orders = new List<BinanceOrder>();

            foreach (var symbol in symbols)
            {
                var ordersResponse = await this.LoadOrdersAsync(symbol, startTime, endTime, tempTokenSource.Token);

                // A symbol whose order response has no content contributes no orders; its trades
                // are then resolved individually in the loop below.
                if (ordersResponse?.Content != null)
                {
                    orders.AddRange(ordersResponse.Content);
                }
            }
            Core.Instance.Loggers.Log($"{Environment.CurrentManagedThreadId} LoadRecoveryTradesAsync period {startTime} - {endTime} orders count {orders.Count}...");

            var ordersDict = orders.ToDictionary(x => x.OrderId, x => x) 
                             ?? new Dictionary<long, BinanceOrder>();

            var trades = accountTradesResponse.Content;

            for (var i = 0; i < trades.Length; i++)
            {
                var trade = trades[i];

                // find order in dict or request current order
                if (!ordersDict.TryGetValue(trade.OrderId, out var order))
                {
                    var orderResponse = await this.TradingApiClient.QueryOrder(new BinanceOrderQueryParams { OrderId = trade.OrderId, Symbol = trade.Symbol }, cancellationToken: tempTokenSource.Token);
                    order = orderResponse.Content;

                    // When the single order query also returns nothing, the error is logged and
                    // this trade keeps its Order unassigned, but it stays in the returned content.
                    if (order is null)
                    {
                        Core.Instance.Loggers.Log($"{Environment.CurrentManagedThreadId} LoadRecoveryTradesAsync period {startTime} - {endTime} skip account trade. Failed to get order {trade.OrderId} for {trade}. Error {orderResponse.Error}", LoggingLevel.Trading);
                        continue;
                    }

                    ordersDict[order.OrderId] = order;
                }

                // Trades are changed in place, so the response returned below carries the attached
                // orders.
                trade.Order = order;
            }

            return accountTradesResponse;
        }, tempTokenSource.Token);
        _ = task.ContinueWith(_ => tempTokenSource.Dispose(), CancellationToken.None);

        return task;
    }

    /// <summary>
    /// Per-symbol order history from the start time with the order-history limit; as with the
    /// per-symbol trade loader, endTime is not sent.
    /// </summary>
    private Task<BinanceResponse<BinanceOrder[]>?> LoadOrdersAsync(string symbol, long startTime, long endTime, CancellationToken cancellationToken)
    {
        var tempTokenSource = CancellationTokenSource.CreateLinkedTokenSource(this.Context.ConnectionCancellation, cancellationToken);
        var task = this.TradingApiClient!.GetAllOrdersAsync(
            new BinanceOrdersQueryParams
            {
                Symbol = symbol,
                StartTime = startTime,
                Limit = this.TradingPlatformManager!.OrdersHistoryPerRequestLimit
            },
            cancellationToken: tempTokenSource.Token);
        _ = task.ContinueWith(_ => tempTokenSource.Dispose(), CancellationToken.None);

        return task;
    }

    /// <summary>
    /// Loads orders for all symbols within the start and end times; the linked source is disposed
    /// when the request task completes, in the same way as the other loaders.
    /// </summary>
    private Task<BinanceResponse<BinanceOrder[]>?> LoadOrdersAsync(long startTime, long endTime, CancellationToken cancellationToken)
    {
        var tempTokenSource = CancellationTokenSource.CreateLinkedTokenSource(this.Context.ConnectionCancellation, cancellationToken);
        var task = this.TradingApiClient!.GetAllOrdersAsync(
            (BinanceOrdersQueryParams)new BinanceAccountTradesQueryParams
            {
                StartTime = startTime,
                EndTime = endTime,
                Limit = this.TradingPlatformManager!.OrdersHistoryPerRequestLimit
            },
            cancellationToken: tempTokenSource.Token);
        _ = task.ContinueWith(_ => tempTokenSource.Dispose(), CancellationToken.None);

        return task;
    }
}
