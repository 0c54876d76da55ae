/*
 * Puts REST calls, an authenticated account websocket and a CommonRequestInterface for market data
 * behind one object, and relays the market data events of that interface. CreateConnection must
 * run first: members that use _commonRequest dereference it with the null-forgiving operator and
 * throw until it is set. StartCacheUpdates then starts two interval runners. One polls trades,
 * open orders and positions, compares each result with the previous snapshot and raises added,
 * removed, updated or closed events. The other republishes fee and margin data as accounts.
 * DisposeConnection stops the interface and the runners, disposes both clients and empties the
 * caches.
 */
#nullable enable
namespace PoloniexAPI;

using PoloniexVendor.CoreLayer;
using PoloniexVendor.PoloniexAPI;
using PoloniexVendor.PoloniexAPI.Models;
using PoloniexVendor.PoloniexAPI.WebSockets;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using GALTETO.Utils;
using Core = TradingPlatform.BusinessLayer.Core;
using LoggingLevel = TradingPlatform.BusinessLayer.LoggingLevel;

internal sealed class CoreLayerFacade
{

    /// <summary>
    /// Stays null until CreateConnection assigns it, so IsConnected, SubscriptionCache and the
    /// subscription methods throw NullReferenceException if called earlier.
    /// </summary>
    private CommonRequestInterface? _commonRequest;
    private readonly PoloniexHttpClient _httpClient;
    private readonly PoloniexAccountDataWebSocket _accountDataWebSocket;
    private readonly IntervalRunner _cacheUpdateRunner;
    private readonly IntervalRunner _accountUpdateRunner;
    /// <summary>
    /// Starts unsignaled. The completion, failure and cancel handlers of the request interface set
    /// it, which releases the wait at the end of CreateConnection.
    /// </summary>
    private readonly AutoResetEvent _connectionLockObject = new(false);

    /// <summary>
    /// Keyed by symbol and replaced with a new dictionary on every position poll, so a reference
    /// taken earlier keeps the older snapshot.
    /// </summary>
    public Dictionary<string, Position> PositionsCache { get; private set; } = new();
    /// <summary>
    /// Filled by CreateConnection, keyed by currency name. Dictionary.Add throws ArgumentException
    /// if two currencies share a name.
    /// </summary>
    public Dictionary<string, PoloniexCurrency> Currencies { get; } = new();
    private readonly ConcurrentCacher<Dictionary<string, PoloniexTicker>> _tickerCache;
    /// <summary>
    /// Open orders keyed by order id from the previous poll. It is the baseline that
    /// ProcessOrderCache compares against.
    /// </summary>
    private Dictionary<long, Order> _orderCache = new();
    /// <summary>
    /// Unix seconds at construction time, so the trade poll reports only trades from that point on.
    /// </summary>
    private int _tradeHistoryTime = (int)new DateTimeOffset(DateTime.UtcNow).ToUnixTimeSeconds();
    /// <summary>
    /// Read only for its DayOfWeek, to decide when the fee data is fetched again.
    /// </summary>
    private DateTime _feeInfoCacheTime;
    private FeeInfo? _feeInfoCache;
    /// <summary>
    /// True only when the request interface, the REST client and the account websocket all report a
    /// connection.
    /// </summary>
    public bool IsConnected => _commonRequest!.IsConnected && _httpClient.IsConnected && _accountDataWebSocket.IsConnected;
    /// <summary>
    /// The websocket's RttTicks value is treated as TimeSpan ticks of 100 ns each.
    /// </summary>
    public TimeSpan RoundTripTime => new(_accountDataWebSocket.RttTicks);

    public SubscriptionCache SubscriptionCache => _commonRequest!.SubscriptionCache;

    public event Action<OrderBook>? OrderBookUpdated;
    public event Action<Ticker>? TickerUpdated;
    public event Action<MarketTrade>? MarketTradeUpdated;
    public event Action<Order>? OrderAdded;
    public event Action<Order>? OrderRemoved;
    public event Action<Trade>? TradeUpdated;
    public event Action<Position>? PositionUpdated;
    public event Action<Position>? PositionClosed;
    public event Action<Account>? AccountUpdated;
    public event Action<Exception>? InitializationFailureOccured;
    public event Action? EventsCanceled;
    public event Action? AccountsRefreshed;
    /// <summary>
    /// Holds the pending AccountsRefreshed task. The continuation set in ProcessFeeInfoCache clears
    /// it.
    /// </summary>
    private Task? _refreshTask;

    public CoreLayerFacade(string key, string secret)
    {
        // The same HttpClient instance is given to both the REST wrapper and the account
        // websocket, so both use this base address and the no-cookie handler.
        HttpClient httpClient = new(handler: new HttpClientHandler { UseCookies = false })
        {
            BaseAddress = new Uri(PoloniexApiEndpoints.GetRestEndpoint())
        };
        _httpClient = new PoloniexHttpClient(client: httpClient);
        _httpClient.InitializationFailureOccured += LogFailure;

        _accountDataWebSocket = new PoloniexAccountDataWebSocket(httpClient, key, secret);
        _accountDataWebSocket.InitializationFailureOccured += LogFailure;

        // The runners are only created here and do nothing until StartCacheUpdates. The arguments
        // 5000 and 10000 set how often each one runs.
        _cacheUpdateRunner = new IntervalRunner(ProcessLatestDataForCache, 5000);
        _accountUpdateRunner = new IntervalRunner(ProcessFeeInfoCache, 10000);

        _tickerCache = new ConcurrentCacher<Dictionary<string, PoloniexTicker>>(100000000, _httpClient.GetTickers);
    }

    /// <summary>
    /// Both clients send initialization exceptions here. They are only logged and are not raised as
    /// InitializationFailureOccured.
    /// </summary>
    private void LogFailure(Exception ex) => Core.Instance.Loggers.Log(ex, null, LoggingLevel.System, null);

    /// <summary>
    /// Cancellation is checked between the steps. Returning early skips the final wait, so the
    /// method can return before any request has completed.
    /// </summary>
    public void CreateConnection(CancellationToken token)
    {
        if (token.IsCancellationRequested)
        {
            return;
        }

        if (token.IsCancellationRequested)
        {
            return;
        }

        // The account websocket is initialized before the request interface is created and
        // started.
        _accountDataWebSocket.Initialize();

        if (token.IsCancellationRequested)
        {
            return;
        }

        // A new interface is built on every call, and its handlers relay to this object's events.
        _commonRequest = new CommonRequestInterface();
        _commonRequest.RequestCompleted += () => _connectionLockObject.Set();
        // A failure releases the waiting thread and also raises InitializationFailureOccured with
        // the exception.
        _commonRequest.RequestFailed += (Exception ex) =>
        {
            _connectionLockObject.Set();
            InitializationFailureOccured?.Invoke(ex);
        };
        _commonRequest.RequestCanceled += () =>
        {
            _connectionLockObject.Set();
            EventsCanceled?.Invoke();
        };
        _commonRequest.OrderBookUpdated += (OrderBook orderBook) => OrderBookUpdated?.Invoke(orderBook);
        _commonRequest.TickerUpdated += (Ticker ticker) => TickerUpdated?.Invoke(ticker);
        _commonRequest.MarketTradeUpdated += (MarketTrade trade) => MarketTradeUpdated?.Invoke(trade);
        _commonRequest.Start();

        if (token.IsCancellationRequested)
        {
            return;
        }

        // Blocks on the asynchronous call. Failures arrive wrapped in an AggregateException.
        // Cancellation during the loop can leave Currencies partly filled.
        foreach (PoloniexCurrency currency in GetCurrenciesAsync().Result)
        {
            if (token.IsCancellationRequested)
            {
                return;
            }

            Currencies.Add(currency.Name, currency);
        }

        // Waits with no timeout until one of the three request handlers signals. If none of them
        // fires, this call never returns.
        _ = _connectionLockObject.WaitOne();
    }

    /// <summary>
    /// Starts only the polling. The polls use the account websocket, so they expect
    /// CreateConnection to have initialized it.
    /// </summary>
    public void StartCacheUpdates()
    {
        _cacheUpdateRunner.Start();
        _accountUpdateRunner.Start();
    }

    /// <summary>
    /// The null-conditional call lets this run even when CreateConnection never created the request
    /// interface.
    /// </summary>
    public void DisposeConnection()
    {
        _commonRequest?.Stop();
        _httpClient.Dispose();
        _accountDataWebSocket.Dispose();
        _cacheUpdateRunner.Stop();
        _accountUpdateRunner.Stop();
        PositionsCache.Clear();
        _orderCache.Clear();
        Currencies.Clear();
    }

    public async Task<Dictionary<string, PoloniexTicker>> GetRecentTickerList()
    {
        return await _tickerCache.Get();
    }

    /// <summary>
    /// Adds currency details to each ticker when both of its currency names are found in
    /// Currencies. For example, base "BTC" described as "Bitcoin" and quoting "USDT" described as
    /// "Tether" give "Bitcoin", the Strings.Slash() text, then "Tether".
    /// </summary>
    public async Task<Dictionary<string, PoloniexTicker>> GetCachedTickerList()
    {
        Dictionary<string, PoloniexTicker> tickerList = await GetRecentTickerList();
        Dictionary<string, PoloniexTicker> marginTickerList = await _httpClient.GetMarginTickers();

        foreach (KeyValuePair<string, PoloniexTicker> ticker in tickerList)
        {
            if (Currencies.TryGetValue(ticker.Value.BaseCurrencyName, out PoloniexCurrency? baseCurrencyInfo) &&
                Currencies.TryGetValue(ticker.Value.QuotingCurrencyName, out PoloniexCurrency? quotingCurrencyInfo))
            {
                ticker.Value.Description = baseCurrencyInfo.Description + Strings.Slash() + quotingCurrencyInfo.Description;
                ticker.Value.BaseCurrency = baseCurrencyInfo;
                ticker.Value.QuotingCurrency = quotingCurrencyInfo;
            }

            // Marks a ticker as margin-enabled when the margin ticker list has the same key.
            // Nothing here sets the flag back to false.
            if (marginTickerList.ContainsKey(ticker.Key))
            {
                ticker.Value.AllowMarginTrading = true;
            }
        }

        return tickerList;
    }

    public async Task<List<Account>> GetFeeInfoList()
    {
        // The fee data is fetched again when it is missing or when today's weekday differs from
        // the weekday it was fetched on. Cached Monday 23:59 and read Tuesday 00:01 triggers a
        // fetch. Cached on one Monday and read on the next Monday does not.
        if (_feeInfoCache == null || _feeInfoCacheTime.DayOfWeek != DateTime.UtcNow.DayOfWeek)
        {
            _feeInfoCacheTime = DateTime.UtcNow;
            _feeInfoCache = await GetFeeInfoAsync();
        }

        // Builds one SPOT entry and then one MARGIN entry, in that order. Both share the same
        // FeeInfo object.
        List<Account> feeInfoList = [];
        Action<AccountType> processor = new(GetFeeInfo);
        processor(AccountType.SPOT);
        processor(AccountType.MARGIN);
        return feeInfoList;

        void GetFeeInfo(AccountType accountType)
        {
            Account addFeeInfo = new(accountType)
            {
                FeeInfo = _feeInfoCache
            };
            switch (accountType)
            {
                case AccountType.SPOT:
                    {
                        addFeeInfo.Name = Strings.AccountSpot();
                        break;
                    }
                case AccountType.MARGIN:
                    {
                        addFeeInfo.Name = Strings.AccountMargin();
                        // Blocks on the margin summary request inside the async method. Only the
                        // MARGIN entry gets a summary.
                        addFeeInfo.MarginSummary = GetMarginSummary().Result;
                        break;
                    }
            }
            feeInfoList.Add(addFeeInfo);
        }
    }

    public async Task<List<PoloniexCurrency>> GetCurrenciesAsync()
    {
        return await _httpClient.GetCurrenciesAsync();
    }

    public async Task<Dictionary<string, MarginInfo>> GetMarginInfo()
    {
        return await _accountDataWebSocket.GetMarginInfo();
    }

    public async Task<AccountBalanceList> GetAccountInfoAsync()
    {
        return await _accountDataWebSocket.GetAccountBalancesAsync();
    }

    public async Task<MarginSummary> GetMarginSummary()
    {
        return await _accountDataWebSocket.GetMarginSummary();
    }

    public async Task<Dictionary<string, string>> GetMarginBalances()
    {
        return await _accountDataWebSocket.GetMarginBalances();
    }

    public async Task<FeeInfo> GetFeeInfoAsync()
    {
        return await _accountDataWebSocket.GetFeeInfoAsync();
    }

    public async Task<AccountInformation> GetAccountInformation()
    {
        return await _accountDataWebSocket.GetAccountInformation();
    }

    public async Task<List<Kline>> GetKlines(string symbol, int startUnixtime, int endUnixtime, int period)
    {
        return await _httpClient.GetKlines(symbol, startUnixtime, endUnixtime, period);
    }

    public async Task<List<Trade>> GetTradeHistory(string symbol, int startUnixtime, int endUnixtime)
    {
        return await _httpClient.GetTradeHistory(symbol, startUnixtime, endUnixtime);
    }

    /// <summary>
    /// The websocket returns open orders grouped by symbol. Each order gets its symbol from the
    /// group key and is added to one flat list.
    /// </summary>
    public async Task<List<Order>> GetOpenOrders()
    {
        List<Order> openOrderList = [];
        Dictionary<string, List<Order>> orderRecords = await _accountDataWebSocket.GetOpenOrders();

        foreach (KeyValuePair<string, List<Order>> records in orderRecords)
        {
            foreach (Order record in records.Value)
            {
                record.Symbol = records.Key;
                openOrderList.Add(record);
            }
        }

        return openOrderList;
    }

    /// <summary>
    /// The overload with a long start returns the websocket list as it is. The overload with two
    /// ints, used by the trade poll, flattens per-symbol groups. The overload that takes a symbol
    /// goes through the REST client instead.
    /// </summary>
    public async Task<List<Trade>> GetTradeHistory(long startUnixtime)
    {
        return await _accountDataWebSocket.GetTradeHistory(startUnixtime);
    }

    public async Task<List<Position>> GetPositions()
    {
        return await _accountDataWebSocket.GetPositions();
    }

    public async Task<List<Trade>> GetTradeHistory(int startUnixtime, int endUnixtime)
    {
        Dictionary<string, List<Trade>> tradeRecords = await _accountDataWebSocket.GetTradeHistory(startUnixtime, endUnixtime);
        List<Trade> tradeRecordList = [];

        foreach (KeyValuePair<string, List<Trade>> records in tradeRecords)
        {
            foreach (Trade record in records.Value)
            {
                record.Symbol = records.Key;
                tradeRecordList.Add(record);
            }
        }

        return tradeRecordList;
    }

    /// <summary>
    /// Both the deposit and withdrawal keys must be in the result, or the indexer throws
    /// KeyNotFoundException. OrderBy is stable, so a deposit and a withdrawal with the same time
    /// keep deposits first.
    /// </summary>
    public async Task<List<Transfer>> GetTransferHistory(int startUnixtime, int endUnixtime)
    {
        Dictionary<string, List<Transfer>> transferRecords = await _accountDataWebSocket.GetTransferHistory(startUnixtime, endUnixtime);
        List<Transfer> transferList = [];

        foreach (Transfer deposit in transferRecords[Strings.DepositsKey()])
        {
            deposit.Type = TransferType.Deposit;
            transferList.Add(deposit);
        }

        foreach (Transfer withdrawal in transferRecords[Strings.WithdrawalsKey()])
        {
            withdrawal.Type = TransferType.Withdrawal;
            transferList.Add(withdrawal);
        }

        transferList = transferList.OrderBy(item => item.DateTime).ToList();
        return transferList;
    }

    /// <summary>
    /// Chooses the websocket call from Operator. The two market-price operators use the overloads
    /// without TimeInForce. An unlisted operator returns OrderResult.Empty without any request.
    /// </summary>
    public async Task<OrderResult> ExecuteOrder(PoloniexOrderRequest ordeRequest)
    {
        return ordeRequest.Operator switch
        {
            PoloniexOperator.ExecuteBuyOrder => await _accountDataWebSocket.ExecuteBuyOrderAsync(ordeRequest.Symbol, ordeRequest.Price, ordeRequest.Amount, ordeRequest.TimeInForce),
            PoloniexOperator.ExecuteSellOrder => await _accountDataWebSocket.ExecuteSellOrderAsync(ordeRequest.Symbol, ordeRequest.Price, ordeRequest.Amount, ordeRequest.TimeInForce),
            PoloniexOperator.ExecuteLimitBuyOrder => await _accountDataWebSocket.ExecuteLimitBuyOrderAsync(ordeRequest.Symbol, ordeRequest.Price, ordeRequest.StopPrice, ordeRequest.Amount),
            PoloniexOperator.ExecuteLimitSellOrder => await _accountDataWebSocket.ExecuteLimitSellOrderAsync(ordeRequest.Symbol, ordeRequest.Price, ordeRequest.StopPrice, ordeRequest.Amount),
            PoloniexOperator.ExecuteModifyOrder => await ModifyOrder(),
            PoloniexOperator.ExecuteCancelOrder => await _accountDataWebSocket.CancelOrderAsync(ordeRequest.OrderId),
            PoloniexOperator.ExecuteBuyOrder_MarketPrice => await _accountDataWebSocket.ExecuteBuyOrderAsync(ordeRequest.Symbol, ordeRequest.Price, ordeRequest.Amount),
            PoloniexOperator.ExecuteSellOrder_MarketPrice => await _accountDataWebSocket.ExecuteSellOrderAsync(ordeRequest.Symbol, ordeRequest.Price, ordeRequest.Amount),

            PoloniexOperator.ExecuteCancelAllOrders => await _accountDataWebSocket.CancelAllOrders(ordeRequest.Symbol),

            _ => OrderResult.Empty
        };

        // After a successful modify that returns an id, the cached order is moved to the new id.
        // For example, order 100 becoming 205 moves the entry from key 100 to key 205, so the next
        // poll does not report 100 as canceled and 205 as new. Add throws if 205 is already
        // cached.
        async Task<OrderResult> ModifyOrder()
        {
            OrderResult orderResult = await _accountDataWebSocket.ModifyOrderAsync(orderNumber: ordeRequest.OrderId, price: ordeRequest.Price, quantity: ordeRequest.Amount, timeInForce: ordeRequest.TimeInForce);
            if (orderResult.Success && orderResult.OrderId.HasValue && _orderCache.TryGetValue(ordeRequest.OrderId, out Order? order))
            {
                _ = _orderCache.Remove(ordeRequest.OrderId);
                _orderCache.Add(orderResult.OrderId.Value, order);
            }

            return orderResult;
        }
    }

    /// <summary>
    /// These pass-throughs need CreateConnection to have run first.
    /// </summary>
    public void AddSubscription(PoloniexTicker ticker, SubscriptionType subscriptionType) => _commonRequest!.AddSubscription(ticker, subscriptionType);
    public void RemoveSubscription(PoloniexTicker ticker, SubscriptionType subscriptionType) => _commonRequest!.RemoveSubscription(ticker, subscriptionType);
    public bool AddOrderBookSubscription(PoloniexTicker ticker, out OrderBook data) => _commonRequest!.AddOrderBookSubscription(ticker, out data);

    /// <summary>
    /// Trades are handled before orders. A filled order is then already removed from _orderCache,
    /// so the order comparison does not report it again as Canceled.
    /// </summary>
    private void ProcessLatestDataForCache()
    {
        ProcessTradeHistory();
        ProcessOrderCache();
        ProcessPositionCache();
    }

    private void ProcessOrderCache()
    {
        // ToDictionary throws ArgumentException if the websocket returns two orders with the same
        // id.
        Dictionary<long, Order> latestOrderCache = GetOpenOrders().Result.ToDictionary(item => item.OrderId, item => item);

        // An id in the old snapshot but not in the new one is reported as Canceled. For example,
        // old {1,2} and new {2,3} remove order 1.
        foreach (long closedOrderId in _orderCache.Keys.Except(latestOrderCache.Keys))
        {
            if (_orderCache.TryGetValue(closedOrderId, out Order? closedOrder))
            {
                closedOrder.Status = OrderStatus.Canceled;
                OrderRemoved?.Invoke(closedOrder);
            }
        }

        // With the same example, order 3 is reported as New.
        foreach (long newOpenOrderId in latestOrderCache.Keys.Except(_orderCache.Keys))
        {
            if (latestOrderCache.TryGetValue(newOpenOrderId, out Order? openOrder))
            {
                openOrder.Status = OrderStatus.New;
                OrderAdded?.Invoke(openOrder);
            }
        }

        // For order 2, which is in both snapshots, the old object is removed as Replaced and the
        // new one added as Modified, but only when Equals finds the two differ.
        foreach (KeyValuePair<long, Order> intersect in _orderCache.Intersect(latestOrderCache, new OrderCacheComparerById()))
        {
            Order oldCache = _orderCache[intersect.Key];
            Order newCache = latestOrderCache[intersect.Key];

            if (!oldCache.Equals(newCache))
            {
                oldCache.Status = OrderStatus.Replaced;
                OrderRemoved?.Invoke(oldCache);

                newCache.Status = OrderStatus.Modified;
                OrderAdded?.Invoke(newCache);
            }
        }

        // The new snapshot becomes the baseline. Orders removed in ProcessTradeHistory stay out
        // only if the websocket no longer lists them.
        _orderCache = latestOrderCache;
    }

    private void ProcessTradeHistory()
    {
        // The two int arguments pick the flattening overload, with the upper bound set to
        // int.MaxValue.
        List<Trade> tradeList = GetTradeHistory(_tradeHistoryTime, int.MaxValue).Result;
        if (tradeList.Count > 0)
        {
            // The next poll starts one second after the date of the newest trade in the list, so
            // that trade is not fetched and reported again. If no trades are returned, the start
            // time stays the same.
            _tradeHistoryTime = (int)new DateTimeOffset(tradeList.Max(item => item.Date)).ToUnixTimeSeconds() + 1;
        }

        foreach (Trade trade in tradeList)
        {
            // Trades of a category other than NORMAL are treated as fills. A cached order is
            // closed as FullyFilled and dropped from the cache. Otherwise an order built from the
            // trade fields is reported, with OrderId 0 when the trade has none.
            if (trade.Category != OrderCategory.NORMAL)
            {
                if (trade.OrderId != 0 && _orderCache.TryGetValue(trade.OrderId, out Order? filledOrder))
                {
                    filledOrder.Status = OrderStatus.FullyFilled;
                    OrderRemoved?.Invoke(filledOrder);
                    _ = _orderCache.Remove(trade.OrderId);
                }
                else
                {
                    filledOrder = new Order()
                    {
                        Date = trade.Date,
                        OrderId = trade.OrderId,
                        Price = trade.Price,
                        Side = trade.Side,
                        Amount = trade.Amount,
                        Symbol = trade.Symbol,
                        Status = OrderStatus.FullyFilled,
                        Margin = trade.AccountType == AccountType.MARGIN
                    };
                    OrderRemoved?.Invoke(filledOrder);
                }
            }

            // Every trade, whatever its category, is raised once as TradeUpdated after any fill
            // handling.
            TradeUpdated?.Invoke(trade);
        }
    }

    private void ProcessPositionCache()
    {
        // Positions are keyed by symbol. Two positions with the same symbol make ToDictionary
        // throw.
        Dictionary<string, Position> latestCache = GetPositions().Result.ToDictionary(item => item.Symbol, item => item);

        // A symbol that is no longer reported closes the cached Position object from the previous
        // snapshot.
        foreach (string closedPositionSymbol in PositionsCache.Keys.Except(latestCache.Keys))
        {
            if (PositionsCache.TryGetValue(closedPositionSymbol, out Position? closedPosition))
            {
                PositionClosed?.Invoke(closedPosition);
            }
        }

        // Newly seen symbols are reported through the same PositionUpdated event as existing ones.
        foreach (string openedPositionKey in latestCache.Keys.Except(PositionsCache.Keys))
        {
            if (latestCache.TryGetValue(openedPositionKey, out Position? openedPosition))
            {
                PositionUpdated?.Invoke(openedPosition);
            }
        }

        // Positions kept between snapshots are re-reported on every cycle. The value passed comes
        // from the latest snapshot.
        foreach (KeyValuePair<string, Position> intersect in PositionsCache.Intersect(second: latestCache, comparer: new CachedPositionComparer()))
        {
            PositionUpdated?.Invoke(latestCache[intersect.Key]);
        }

        // Assigning a new dictionary, instead of changing the old one, is what makes earlier
        // references keep the older snapshot.
        PositionsCache = latestCache;
    }

    /// <summary>
    /// Every cycle raises AccountUpdated for the SPOT entry, then the MARGIN entry, even when the
    /// fee data did not change.
    /// </summary>
    private void ProcessFeeInfoCache()
    {
        foreach (Account feeInfo in GetFeeInfoList().Result)
        {
            AccountUpdated?.Invoke(feeInfo);
        }

        // At most one AccountsRefreshed task runs at a time. Its continuation clears the field so
        // a later cycle can start another. A task that has already completed is also replaced.
        if (_refreshTask == null || _refreshTask.IsCompleted)
        {
            // StartNew runs the subscribers on the thread pool, so this cycle does not wait for
            // AccountsRefreshed handlers to finish.
            _refreshTask = Task.Factory.StartNew(() => AccountsRefreshed?.Invoke()).ContinueWith(_ => _refreshTask = null);
        }
    }
}
