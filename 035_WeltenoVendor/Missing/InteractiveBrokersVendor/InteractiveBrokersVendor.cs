// The vendor proper that SmartOnlyInteractiveBrokersVendor derives from; no file of the repository holds it. Written
// from its callers (SmartOnlyInteractiveBrokersVendor and IBClient): metadata and settings (host, port), Connect over
// IBClient, accounts with their balance (the gateway's account values), symbols from contract details (cached), level-1
// quotes, daily history bars, orders placed (on the contract of the order's destination where the vendor names one)
// with their statuses, cancelled, positions closed by an opposite market order, and the P/L of each position lot the
// gateway streams for it (UpdatePnlSingle) after the portfolio update seeded it.
using System.Collections.Concurrent;
using System.Globalization;
using IBApi;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using Contract = IBApi.Contract;
using Order = IBApi.Order;

namespace InteractiveBrokersVendor;

internal class InteractiveBrokersVendor : Vendor
{
    private const string VENDOR_NAME = "Interactive Brokers";
    internal const string HOST_SETTING = "Host";
    internal const string PORT_SETTING = "Port";
    protected const string SMART_EXCHANGE = "SMART";
    private static readonly TimeSpan RequestTimeout = TimeSpan.FromSeconds(10);
    // The account value that is the account's balance: its cash, in the account's base currency.
    private const string ACCOUNT_VALUE_BALANCE = "TotalCashValue";

    private protected readonly ConcurrentDictionary<string, Contract> contractsCache = new();
    private protected readonly ConcurrentDictionary<string, PnL> positionsPnlInfo = new();
    private protected readonly ConcurrentDictionary<string, int> pnlRequestsIds = new();
    private protected readonly ConcurrentDictionary<int, string> positionsIdsForPnl = new();
    private protected int requestId;
    private protected IBClient client;

    private readonly ConcurrentDictionary<int, IBContractRequestWaiter> contractRequests = new();
    private readonly ConcurrentDictionary<int, string> marketDataRequests = new();
    private readonly ConcurrentDictionary<int, (List<IHistoryItem> items, ManualResetEventSlim done)> historyRequests = new();
    private readonly ConcurrentDictionary<int, (double bid, double bidSize, double ask, double askSize)> lastQuotes = new();
    private readonly ConcurrentDictionary<int, MessageOpenOrder> orders = new();
    private readonly ConcurrentDictionary<string, MessageAccount> accountMessages = new();
    private string[] accounts = Array.Empty<string>();
    private int nextOrderId;

    public static VendorMetaData GetVendorMetaData() => new VendorMetaData
    {
        VendorName = VENDOR_NAME,
        GetDefaultConnections = () => new List<ConnectionInfo>
        {
            Vendor.CreateDefaultConnectionInfo(typeof(InteractiveBrokersVendor).Assembly, VENDOR_NAME, VENDOR_NAME, "interactivebrokers.svg",
                VENDOR_NAME, true, ConnectionState.Disconnected, null, new List<ConnectionInfoLink>())
        },
        GetConnectionParameters = () => new List<SettingItem>
        {
            new SettingItemString(HOST_SETTING, "127.0.0.1"),
            new SettingItemInteger(PORT_SETTING, (int)IBConnectionPortType.IBGateway)
        }
    };

    public override bool AllowNonFixedList => true;

    public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
    {
        var settings = connectRequestParameters.ConnectionSettings;
        string host = settings?.GetItemByPath(HOST_SETTING)?.Value as string ?? "127.0.0.1";
        int port = settings?.GetItemByPath(PORT_SETTING)?.Value is int p ? p : (int)IBConnectionPortType.IBGateway;

        client = new IBClient();
        using var accountsReceived = new ManualResetEventSlim(false);
        client.ManagedAccounts = m => { accounts = m.AccountsList; accountsReceived.Set(); };
        client.ContractDetails = m => { if (contractRequests.TryGetValue(m.RequestId, out var w)) w.Add(m.ContractDetails); };
        client.ContractDetailsEnd = m => { if (contractRequests.TryRemove(m.RequestId, out var w)) w.Finish(); };
        client.Error = Client_Error;
        client.TickPrice = Client_TickPrice;
        client.TickSize = Client_TickSize;
        client.HistoricalData = m => { if (historyRequests.TryGetValue(m.RequestId, out var r)) lock (r.items) r.items.Add(ToBar(m.Bar)); };
        client.HistoricalDataEnd = m => { if (historyRequests.TryGetValue(m.RequestId, out var r)) r.done.Set(); };
        client.UpdatePortfolio = Client_UpdatePortfolio;
        client.UpdatePnlSingle = Client_UpdatePnlSingle;
        client.NextValidId = m => Interlocked.Exchange(ref nextOrderId, m.OrderId);
        client.OrderStatus = Client_OrderStatus;
        client.UpdateAccountValue = Client_UpdateAccountValue;

        client.Connect(host, port, 0, connectRequestParameters.CancellationToken);
        if (!client.Connected)
            return ConnectionResult.CreateFail($"Can't connect to {host}:{port}", null);
        if (!accountsReceived.Wait(RequestTimeout, connectRequestParameters.CancellationToken))
            return ConnectionResult.CreateFail("No accounts from the gateway", null);
        foreach (var account in accounts)
            client.RequestAccountUpdates(true, account);
        return ConnectionResult.CreateSuccess();
    }

    public override void Disconnect()
    {
        client?.Disconnect();
        client?.Dispose();
    }

    public override IList<MessageAccount> GetAccounts(CancellationToken token) =>
        accounts.Select(a => accountMessages.TryGetValue(a, out var m) ? m : new MessageAccount { AccountId = a, AccountName = a }).ToList();

    /// <summary>The account's balance comes with the account values the gateway sends on the account-updates subscription.</summary>
    private void Client_UpdateAccountValue(IBMessageUpdateAccountValue e)
    {
        if (e.Key != ACCOUNT_VALUE_BALANCE || !double.TryParse(e.Value, NumberStyles.Float, CultureInfo.InvariantCulture, out var balance))
            return;
        var account = new MessageAccount { AccountId = e.AccountName, AccountName = e.AccountName, AssetId = e.Currency, Balance = balance };
        accountMessages[e.AccountName] = account;
        PushMessage(account);
    }

    private void Client_Error(IBMessageError e)
    {
        if (contractRequests.TryRemove(e.RequestId, out var waiter))
            waiter.Finish(e.ErrorMsg);
        if (historyRequests.TryGetValue(e.RequestId, out var r))
            r.done.Set();
        Core.Instance.Loggers.Log($"{VENDOR_NAME}: {e.ErrorCode} {e.ErrorMsg}", LoggingLevel.Error);
    }

    #region Symbols

    private protected string CreateSymbolIdOld(Contract c) =>
        string.Join("|", c.Symbol, c.SecType, c.Currency, c.ConId.ToString(CultureInfo.InvariantCulture), c.Exchange);

    private protected virtual string CreateSymbolId(Contract contract) => CreateSymbolIdOld(contract);

    private protected virtual bool SkipStocksOnsearch(Contract contract) => false;

    private protected virtual Contract GetContractByDestination(OrderRequestParameters parameters) => null;

    private protected virtual void Client_UpdatePortfolio(IBMessageUpdatePortfolio e) { }

    private static Contract ParseSymbolId(string symbolId)
    {
        var p = symbolId.Split('|');
        if (p.Length != 5)
            return null;
        return new Contract { Symbol = p[0], SecType = p[1], Currency = p[2], ConId = int.Parse(p[3], CultureInfo.InvariantCulture), Exchange = p[4] };
    }

    private protected IBContractRequestWaiter RequestContractFromServer(Contract contract, CancellationToken token = default)
    {
        if (client is not { Connected: true })
            return null;
        int id = Interlocked.Increment(ref requestId);
        var waiter = new IBContractRequestWaiter();
        contractRequests[id] = waiter;
        client.RequestContractDetails(id, contract);
        waiter.Wait(RequestTimeout, token);
        contractRequests.TryRemove(id, out _);
        return waiter;
    }

    private MessageSymbol ToMessageSymbol(ContractDetails d)
    {
        var c = d.Contract;
        string id = CreateSymbolId(c);
        contractsCache[id] = c;
        return new MessageSymbol(id)
        {
            Name = c.Symbol,
            Description = d.LongName,
            ExchangeId = c.Exchange,
            SymbolType = c.SecType switch
            {
                IBClient.SECTYPE_STOCK => SymbolType.Equities,
                IBClient.SECTYPE_FUTURE => SymbolType.Futures,
                IBClient.SECTYPE_CASH => SymbolType.Forex,
                IBClient.SECTYPE_OPTION => SymbolType.Options,
                IBClient.SECTYPE_INDEX => SymbolType.Indexes,
                IBClient.SECTYPE_CFD => SymbolType.CFD,
                IBClient.SECTYPE_CRYPTO => SymbolType.Crypto,
                _ => SymbolType.Synthetic
            },
            VariableTickList = new List<VariableTick> { new VariableTick(d.MinTick > 0 ? d.MinTick : 0.01, 1) },
            QuotingCurrencyAssetID = c.Currency,
            HistoryType = HistoryType.Last
        };
    }

    public override IList<MessageSymbolInfo> SearchSymbols(SearchSymbolsRequestParameters requestParameters)
    {
        var waiter = RequestContractFromServer(new Contract { Symbol = requestParameters.FilterName }, requestParameters.CancellationToken);
        if (waiter is not { isFinish: true })
            return new List<MessageSymbolInfo>();
        return waiter.Response.Where(d => !SkipStocksOnsearch(d.Contract)).Select(d => (MessageSymbolInfo)ToMessageSymbol(d)).ToList();
    }

    public override MessageSymbol GetNonFixedSymbol(GetSymbolRequestParameters requestParameters)
    {
        if (!contractsCache.TryGetValue(requestParameters.SymbolId, out var contract))
            contract = ParseSymbolId(requestParameters.SymbolId);
        if (contract == null)
            return null;
        var waiter = RequestContractFromServer(contract, requestParameters.CancellationToken);
        if (waiter is not { isFinish: true } || waiter.Response.Count == 0)
            return null;
        var symbol = ToMessageSymbol(waiter.Response[0]);
        contractsCache[requestParameters.SymbolId] = waiter.Response[0].Contract;
        return symbol;
    }

    #endregion

    #region Trading

    public override IList<OrderType> GetAllowedOrderTypes(CancellationToken token) => new List<OrderType>
    {
        new MarketOrderType(TimeInForce.Day, TimeInForce.GTC, TimeInForce.IOC, TimeInForce.FOK),
        new LimitOrderType(TimeInForce.Day, TimeInForce.GTC, TimeInForce.IOC, TimeInForce.FOK),
        new StopOrderType(TimeInForce.Day, TimeInForce.GTC)
    };

    /// <summary>
    /// Sends the order under the next order id the gateway gave, on the contract of its destination (where the vendor
    /// names one) or else the symbol's own; its statuses come back through OrderStatus.
    /// </summary>
    public override TradingOperationResult PlaceOrder(PlaceOrderRequestParameters parameters)
    {
        var contract = GetContractByDestination(parameters);
        if (contract == null && !contractsCache.TryGetValue(parameters.SymbolId, out contract))
            return TradingOperationResult.CreateError(parameters.RequestId, "Unknown symbol " + parameters.SymbolId);
        if (client is not { Connected: true })
            return TradingOperationResult.CreateError(parameters.RequestId, "Not connected");

        var order = new Order
        {
            Action = parameters.Side == Side.Buy ? IBClient.ACTION_BUY : IBClient.ACTION_SELL,
            TotalQuantity = (decimal)parameters.Quantity,
            Account = parameters.AccountId,
            Tif = parameters.TimeInForce switch
            {
                TimeInForce.GTC => IBClient.TIFF_GOODTILLCANCEL,
                TimeInForce.IOC => IBClient.TIFF_IMMEDIATEORCANCEL,
                TimeInForce.FOK => IBClient.TIFF_FILLORKILL,
                _ => IBClient.TIFF_DAY
            }
        };
        switch (parameters.OrderTypeId)
        {
            case OrderType.Market:
                order.OrderType = IBClient.ORDERTYPE_MARKET;
                break;
            case OrderType.Limit:
                order.OrderType = IBClient.ORDERTYPE_LIMIT;
                order.LmtPrice = parameters.Price;
                break;
            case OrderType.Stop:
                order.OrderType = IBClient.ORDERTYPE_STOP;
                order.AuxPrice = parameters.TriggerPrice;
                break;
            default:
                return TradingOperationResult.CreateError(parameters.RequestId, "Unsupported order type " + parameters.OrderTypeId);
        }

        int id = Interlocked.Increment(ref nextOrderId) - 1;
        order.OrderId = id;
        orders[id] = new MessageOpenOrder(parameters.SymbolId)
        {
            OrderId = id.ToString(CultureInfo.InvariantCulture),
            AccountId = parameters.AccountId,
            Side = parameters.Side,
            OrderTypeId = parameters.OrderTypeId,
            TotalQuantity = parameters.Quantity,
            Price = parameters.Price,
            TriggerPrice = parameters.TriggerPrice,
            TimeInForce = parameters.TimeInForce,
            Status = OrderStatus.Opened,
            LastUpdateTime = DateTime.UtcNow
        };
        client.PlaceOrder(id, contract, order);
        return TradingOperationResult.CreateSuccess(parameters.RequestId, order.OrderId.ToString(CultureInfo.InvariantCulture));
    }

    public override TradingOperationResult CancelOrder(CancelOrderRequestParameters parameters)
    {
        if (!int.TryParse(parameters.OrderId, NumberStyles.Integer, CultureInfo.InvariantCulture, out int id) || !orders.ContainsKey(id))
            return TradingOperationResult.CreateError(parameters.RequestId, "Unknown order " + parameters.OrderId);
        if (client is not { Connected: true })
            return TradingOperationResult.CreateError(parameters.RequestId, "Not connected");
        client.CancelOrder(id, new OrderCancel());
        return TradingOperationResult.CreateSuccess(parameters.RequestId, parameters.OrderId);
    }

    /// <summary>Closes the position (or the quantity asked) by a market order of the opposite side.</summary>
    public override TradingOperationResult ClosePosition(ClosePositionRequestParameters parameters) => PlaceOrder(new PlaceOrderRequestParameters
    {
        RequestId = parameters.RequestId,
        Symbol = parameters.Position.Symbol,
        Account = parameters.Position.Account,
        Side = parameters.Position.Side == Side.Buy ? Side.Sell : Side.Buy,
        OrderTypeId = OrderType.Market,
        Quantity = double.IsNaN(parameters.CloseQuantity) ? parameters.Position.Quantity : parameters.CloseQuantity,
        PositionId = parameters.Position.Id
    });

    private void Client_OrderStatus(IBMessageOrderStatus e)
    {
        if (!orders.TryGetValue(e.OrderId, out var order))
            return;
        order.FilledQuantity = (double)e.Filled;
        if (e.AvgFillPrice > 0)
            order.AverageFillPrice = e.AvgFillPrice;
        order.LastUpdateTime = DateTime.UtcNow;
        order.OriginalStatus = e.Status;
        switch (e.Status)
        {
            case IBClient.ORDER_STATUS_FILLED when e.Remaining == 0:
                order.Status = OrderStatus.Filled;
                break;
            case IBClient.ORDER_STATUS_CANCELED or IBClient.ORDER_STATUS_APICANCELLED:
                order.Status = OrderStatus.Cancelled;
                break;
            case IBClient.ORDER_STATUS_INACTIVE:
                order.Status = OrderStatus.Refused;
                break;
            default:
                order.Status = e.Filled > 0 ? OrderStatus.PartiallyFilled : OrderStatus.Opened;
                PushMessage(order);
                PushMessage(new MessageOrderHistory(order));
                return;
        }
        orders.TryRemove(e.OrderId, out _);
        PushMessage(new MessageOrderHistory(order));
        PushMessage(new MessageCloseOrder { OrderId = order.OrderId });
    }

    /// <summary>The P/L of a position lot: the portfolio update's unrealized P/L, then each one the gateway streams for it.</summary>
    public override PnL CalculatePnL(PnLRequestParameters parameters) =>
        parameters.PositionId != null && positionsPnlInfo.TryGetValue(parameters.PositionId, out var pnl) ? pnl : null;

    private void Client_UpdatePnlSingle(IBMessageUpdatePnlSingle e)
    {
        if (!positionsIdsForPnl.TryGetValue(e.RequestId, out var positionId) || !positionsPnlInfo.TryGetValue(positionId, out var pnl))
            return;
        if (!double.IsNaN(e.UnrealizedPnL) && e.UnrealizedPnL != double.MaxValue)
            positionsPnlInfo[positionId] = new PnL { GrossPnL = new PnLItem { AssetID = pnl.GrossPnL?.AssetID, Value = e.UnrealizedPnL } };
    }

    #endregion

    #region Quotes

    public override void SubscribeSymbol(SubscribeQuotesParameters parameters)
    {
        if (!contractsCache.TryGetValue(parameters.SymbolId, out var contract) || client == null)
            return;
        if (marketDataRequests.Values.Contains(parameters.SymbolId))
            return;
        int id = Interlocked.Increment(ref requestId);
        marketDataRequests[id] = parameters.SymbolId;
        client.RequestMarketData(id, contract, "", false);
    }

    public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters)
    {
        foreach (var pair in marketDataRequests.Where(p => p.Value == parameters.SymbolId).ToList())
        {
            marketDataRequests.TryRemove(pair.Key, out _);
            lastQuotes.TryRemove(pair.Key, out _);
            client?.CancelMarketData(pair.Key);
        }
    }

    // Tick field codes: 0 bid size, 1 bid, 2 ask, 3 ask size, 4 last, 5 last size.
    private void Client_TickPrice(IBMessageTickPrice e)
    {
        if (!marketDataRequests.TryGetValue(e.TickerId, out var symbolId))
            return;
        var q = lastQuotes.GetValueOrDefault(e.TickerId);
        switch (e.TickType)
        {
            case 1: q.bid = e.Price; break;
            case 2: q.ask = e.Price; break;
            case 4: PushMessage(new Last(symbolId, e.Price, 0, DateTime.UtcNow)); return;
            default: return;
        }
        lastQuotes[e.TickerId] = q;
        if (q.bid > 0 && q.ask > 0)
            PushMessage(new Quote(symbolId, q.bid, q.bidSize, q.ask, q.askSize, DateTime.UtcNow));
    }

    private void Client_TickSize(IBMessageTickSize e)
    {
        if (!marketDataRequests.ContainsKey(e.TickerId))
            return;
        var q = lastQuotes.GetValueOrDefault(e.TickerId);
        if (e.TickType == 0) q.bidSize = (double)e.Size;
        else if (e.TickType == 3) q.askSize = (double)e.Size;
        else return;
        lastQuotes[e.TickerId] = q;
    }

    #endregion

    #region History

    private static HistoryItemBar ToBar(Bar bar)
    {
        var time = DateTime.SpecifyKind(DateTime.ParseExact(bar.Time.Trim()[..8], IBClient.DATE_TIME_FORMAT, CultureInfo.InvariantCulture), DateTimeKind.Utc);
        return new HistoryItemBar { TicksLeft = time.Ticks, Open = bar.Open, High = bar.High, Low = bar.Low, Close = bar.Close, Volume = (double)bar.Volume };
    }

    public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters)
    {
        if (client == null || !contractsCache.TryGetValue(requestParameters.SymbolId, out var contract))
            return new List<IHistoryItem>();
        int days = Math.Max(1, (int)Math.Ceiling((requestParameters.ToTime - requestParameters.FromTime).TotalDays));
        int id = Interlocked.Increment(ref requestId);
        var request = (items: new List<IHistoryItem>(), done: new ManualResetEventSlim(false));
        historyRequests[id] = request;
        client.RequestHistoricalData(id, contract, requestParameters.ToTime.ToUniversalTime().ToString(IBClient.HISTORY_REQUEST_TIME_FORMAT_UTC, CultureInfo.InvariantCulture),
            $"{days} D", "1 day", "TRADES", 0, false);
        try { request.done.Wait(RequestTimeout, requestParameters.CancellationToken); }
        catch (OperationCanceledException) { }
        historyRequests.TryRemove(id, out _);
        lock (request.items)
            return request.items.Where(i => i.TicksLeft >= requestParameters.FromTime.Ticks && i.TicksLeft <= requestParameters.ToTime.Ticks).ToList();
    }

    #endregion
}
