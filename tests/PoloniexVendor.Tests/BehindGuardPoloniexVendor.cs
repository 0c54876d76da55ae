using PoloniexVendor;
using PoloniexVendor.PoloniexAPI;
using PoloniexVendor.PoloniexAPI.Models;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace PoloniexVendor.Tests;

/// <summary>
/// The part's PoloniexVendor behind its integrity guard. PoloniexVendor's static constructor checks the Authenticode
/// signature of the core's and its own file and ends the process when they are not signed, as in this build; it runs
/// as soon as the core lists the vendor's connection. This vendor does what PoloniexVendor does after the guard, with
/// the part's own PoloniexClient and conversions (PoloniexExtensions): the keys from the settings, the client's events
/// turned into the core's messages, symbols, subscriptions, history, accounts, balances and orders (a market order
/// as an aggressive limit). The two URL settings point the client at the replacement exchange.
/// </summary>
public sealed class BehindGuardPoloniexVendor : Vendor
{
    public const string VENDOR_NAME = "Poloniex (behind its guard)";
    public const string PUBLIC_KEY = "PublicKey";
    public const string SECRET_KEY = "SecretKey";
    public const string REST_URL = "REST URL";
    public const string WS_URL = "WS URL";

    private PoloniexClient client;
    private readonly Dictionary<string, PoloniexTicker> tickerById = new();
    private readonly Dictionary<string, PoloniexTicker> tickerBySymbol = new();
    private readonly Dictionary<long, PoloniexOrder> orders = new();
    private readonly Dictionary<string, PoloniexPosition> positions = new();

    public static VendorMetaData GetVendorMetaData() => new()
    {
        VendorName = VENDOR_NAME,
        GetDefaultConnections = () => new List<ConnectionInfo> { CreateDefaultConnectionInfo(typeof(BehindGuardPoloniexVendor).Assembly, VENDOR_NAME, VENDOR_NAME, string.Empty) },
        GetConnectionParameters = () => new List<SettingItem>
        {
            new SettingItemString(PUBLIC_KEY, string.Empty),
            new SettingItemPassword(SECRET_KEY, new PasswordHolder(string.Empty)),
            new SettingItemString(REST_URL, string.Empty),
            new SettingItemString(WS_URL, string.Empty)
        }
    };

    public static Connection CreateConnection(string rest, string ws, string apiKey, string secret)
    {
        var info = GetVendorMetaData().GetDefaultConnections()[0];
        info.Name = $"{VENDOR_NAME} {Guid.NewGuid():N}";
        info.Settings = new List<SettingItem>
        {
            new SettingItemString(PUBLIC_KEY, apiKey),
            new SettingItemPassword(SECRET_KEY, new PasswordHolder(secret)),
            new SettingItemString(REST_URL, rest),
            new SettingItemString(WS_URL, ws)
        };
        return Core.Instance.Connections.CreateConnection(info);
    }

    public override ConnectionResult Connect(ConnectRequestParameters parameters)
    {
        var settings = parameters.ConnectionSettings;
        PoloniexClient.RestUrl = settings.GetValue<string>(new[] { REST_URL });
        PoloniexClient.WebSocketUrl = settings.GetValue<string>(new[] { WS_URL });
        PoloniexExtensions.ConnectionCancellationToken = parameters.CancellationToken;
        var apiKey = settings.GetValue<string>(new[] { PUBLIC_KEY });
        var secret = settings.GetValue<string>(new[] { SECRET_KEY });
        if (string.IsNullOrEmpty(apiKey) || string.IsNullOrEmpty(secret))
            return ConnectionResult.CreateFail("Public key is empty", null);

        try
        {
            client = new PoloniexClient(apiKey, secret);
            client.SetCancellationToken(parameters.CancellationToken);
            client.OnQuote += q => Push(q.Symbol, id => new Quote(id, q.Bid, q.BidSize, q.Ask, q.AskSize, q.DateTime));
            client.OnLast += l => Push(l.Symbol, id => new Last(id, l.Price, l.Size, l.DateTime));
            client.OnQuoteLevel2 += OnQuoteLevel2;
            client.OnError += ex => Core.Instance.Loggers.Log(ex);
            client.OnOrderUpdate += OnOrderUpdate;
            client.OnOrderClose += OnOrderClose;
            client.OnTradeHistoryUpdate += t =>
            {
                if (tickerBySymbol.TryGetValue(t.Symbol ?? string.Empty, out var ticker))
                    t.Ticker = ticker;
                PushMessage(t.ToMessageTrade());
            };
            client.OnMarginPositionUpdate += p =>
            {
                p.Ticker = tickerBySymbol.GetValueOrDefault(p.Symbol);
                PushMessage(p.ToMessageOpenPosition());
                positions[p.Symbol] = p;
            };
            client.OnMarginPositionClose += p =>
            {
                PushMessage(p.ToMessageClosePosition());
                positions.Remove(p.Symbol);
            };
            // As PoloniexVendor.OnConnectSockets: the balances are read again and pushed.
            client.OnConnectSockets += () =>
            {
                foreach (var balance in GetCryptoAssetBalances(CancellationToken.None))
                    PushMessage(balance);
            };

            foreach (var order in client.GetAllOpenOrdersAndMargin().Result)
                orders.Add(order.OrderId, order);
            foreach (var position in client.GetMarginPositions().Result)
                positions.Add(position.Symbol, position);
            return ConnectionResult.CreateSuccess(string.Empty);
        }
        catch (Exception ex)
        {
            return ConnectionResult.CreateFail(ex.InnerException?.Message ?? ex.Message, null);
        }
    }

    public override void OnConnected(CancellationToken token)
    {
        PoloniexExtensions.ConnectionCancellationToken = new CancellationToken();
        client.Connect();
    }

    public override void Disconnect() => client?.Disconnect();

    public override PingResult Ping() => new() { State = client.IsConnected ? PingEnum.Success : PingEnum.NoReply, RoundTripTime = client.RoundTripTime };

    public override IList<MessageSymbol> GetSymbols(CancellationToken token)
    {
        var symbols = new List<MessageSymbol>();
        foreach (var ticker in client.GetMarkets().Result.Values)
        {
            symbols.Add(ticker.ToMessageSymbol());
            tickerById[ticker.Id.ToString()] = ticker;
            tickerBySymbol[ticker.PoloniexSymbol] = ticker;
        }

        return symbols;
    }

    public override IList<MessageAsset> GetAssets(CancellationToken token) => client.Currencies.Values.Select(c => c.ToMessageAsset()).ToList();

    public override IList<MessageAccount> GetAccounts(CancellationToken token) => client.GetAccounts().Result.Select(a => a.ToMessageAccount()).ToList();

    public override IList<MessageOpenOrder> GetPendingOrders(CancellationToken token) => orders.Values.Select(o =>
    {
        o.Ticker = tickerBySymbol.GetValueOrDefault(o.Symbol);
        return o.ToMessageOpenOrder();
    }).ToList();

    public override IList<MessageOpenPosition> GetPositions(CancellationToken token) => positions.Values.Select(p =>
    {
        p.Ticker = tickerBySymbol.GetValueOrDefault(p.Symbol);
        return p.ToMessageOpenPosition();
    }).ToList();

    /// <summary>
    /// As PoloniexVendor.UpdatedCryptoBalances: balances of the account its L.MarginAccount names, valued in USD through BTC_USDT.
    /// </summary>
    public override IList<MessageCryptoAssetBalances> GetCryptoAssetBalances(CancellationToken token)
    {
        var tickers = client.GetTickers().Result;
        var usdt = tickers.TryGetValue("BTC_USDT", out var usdtTicker) ? usdtTicker.Last : 1;
        return client.GetBalances().Result
            .Where(pair => client.Currencies.ContainsKey(pair.Key))
            .Select(pair => new MessageCryptoAssetBalances
            {
                AccountId = L.MarginAccount,
                AssetId = client.Currencies[pair.Key].Id.ToString(),
                AvailableBalance = pair.Value.Available,
                ReservedBalance = pair.Value.OnOrders,
                TotalBalance = pair.Value.Available + pair.Value.OnOrders,
                TotalInBTC = pair.Value.BTCValue,
                TotalInUSD = pair.Key == "USDT" ? pair.Value.Available + pair.Value.OnOrders : (double)((decimal)pair.Value.BTCValue * (decimal)usdt),
            }).ToList();
    }

    public override void SubscribeSymbol(SubscribeQuotesParameters parameters)
    {
        if (!tickerById.TryGetValue(parameters.SymbolId, out var ticker))
            return;
        var type = parameters.SubscribeType.ToPoloniexSubscribeType();
        if (type == PoloniexSubscribeType.Ticker)
        {
            var fresh = client.GetTickers().Result;
            if (fresh.TryGetValue(ticker.PoloniexSymbol, out var current))
            {
                current.Id = ticker.Id;
                PushMessage(current.ToDayBarMessage());
            }

            client.Subscribe(ticker, PoloniexSubscribeType.Quote);
        }

        client.Subscribe(ticker, type);
    }

    public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters)
    {
        if (!tickerById.TryGetValue(parameters.SymbolId, out var ticker))
            return;
        var type = parameters.SubscribeType.ToPoloniexSubscribeType();
        client.Unsubscribe(ticker, type);
        if (type == PoloniexSubscribeType.Ticker)
            client.Unsubscribe(ticker, PoloniexSubscribeType.Quote);
    }

    public override HistoryMetadata GetHistoryMetadata(CancellationToken token) => new()
    {
        AllowedAggregations = new[] { HistoryAggregationTick.StaticName, HistoryAggregationTime.StaticName },
        AllowedPeriodsHistoryAggregationTime = new[] { Period.MIN1, Period.MIN5, Period.MIN15, Period.MIN30, Period.HOUR2, Period.HOUR4, Period.DAY1 },
        AllowedHistoryTypesHistoryAggregationTime = new[] { HistoryType.Last },
        AllowedHistoryTypesHistoryAggregationTick = new[] { HistoryType.Last },
    };

    /// <summary>
    /// As PoloniexVendor.LoadHistory: ticks from the pair's trades, one-minute bars built from the trades, other
    /// periods from the exchange's candles.
    /// </summary>
    public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters request)
    {
        if (!tickerById.TryGetValue(request.SymbolId, out var ticker))
            return new List<IHistoryItem>();
        var start = (int)new DateTimeOffset(request.FromTime).ToUnixTimeSeconds();
        var end = (int)new DateTimeOffset(request.ToTime).ToUnixTimeSeconds();
        var result = new List<IHistoryItem>();
        switch (request.Aggregation)
        {
            case HistoryAggregationTick:
                foreach (var tick in client.GetTradeHistory(ticker.PoloniexSymbol, start, end).Result.OrderBy(t => t.Date))
                    result.Add(tick.ToHistoryItemLast(result.LastOrDefault()));
                break;
            case HistoryAggregationTime time when time.Period == Period.MIN1:
                result.AddRange(client.GetTradeHistory(ticker.PoloniexSymbol, start, end).Result.ToHistoryItemBars().OrderBy(b => b.TicksLeft));
                break;
            case HistoryAggregationTime time:
                result.AddRange(client.GetOHLCV(ticker.PoloniexSymbol, time.Period.ToPoloniexPeriod(), start, end).Result.Select(c => c.ToHistoryItemBar()));
                break;
        }

        return result;
    }

    public override IList<OrderType> GetAllowedOrderTypes(CancellationToken token) => PoloniexExtensions.AllowedOrderTypes();

    public override TradingOperationResult PlaceOrder(PlaceOrderRequestParameters request)
    {
        if (!tickerById.TryGetValue(request.Symbol.Id, out var ticker))
            return TradingOperationResult.CreateError(request.RequestId, "Symbol does not exist");
        // As PoloniexVendor.PlaceOrder: a market order goes as a limit at the best quote moved through the book by its spread (10%).
        if (request.OrderTypeId == OrderType.Market)
        {
            if (!client.TryGetQuoteLevel2(ticker, out var quote))
                return TradingOperationResult.CreateError(request.RequestId, "Current quote is absent");
            request.Price = request.Side == Side.Buy ? quote.Ask + quote.Ask * 0.1 : quote.Bid - quote.Bid * 0.1;
        }

        var margin = request.Account.Id.ToPoloniexAccountType() == PoloniexAccountType.Margin;
        var order = new PoloniexOrderRequest
        {
            Symbol = ticker.PoloniexSymbol,
            PoloniexOrderType = request.Side == Side.Buy
                ? (margin ? PoloniexOrderType.BuyMargin : PoloniexOrderType.ExchangeBUY)
                : (margin ? PoloniexOrderType.SellMargin : PoloniexOrderType.ExchangeSELL),
            Price = request.Price,
            Amount = request.Quantity,
            TimeInForce = request.TimeInForce.ToPoloniexTimeInForceType(),
        };
        var result = client.PlaceOrder(order).Result;
        return !result.Success || !result.OrderId.HasValue
            ? TradingOperationResult.CreateError(request.RequestId, result.Message)
            : TradingOperationResult.CreateSuccess(request.RequestId, result.OrderId.Value.ToString());
    }

    public override TradingOperationResult CancelOrder(CancelOrderRequestParameters request)
    {
        if (!long.TryParse(request.Order.Id, out var orderId))
            return TradingOperationResult.CreateError(request.RequestId, "OrderId is invalid");
        var result = client.PlaceOrder(new PoloniexOrderRequest { OrderId = orderId, PoloniexOrderType = PoloniexOrderType.CancelOrder }).Result;
        return result.Success ? TradingOperationResult.CreateSuccess(request.RequestId, null) : TradingOperationResult.CreateError(request.RequestId, result.Message);
    }

    private void Push(string poloniexSymbol, Func<string, Message> create)
    {
        if (tickerBySymbol.TryGetValue(poloniexSymbol, out var ticker))
            PushMessage(create(ticker.Id.ToString()));
    }

    private void OnQuoteLevel2(PoloniexQuoteLevelII quote)
    {
        if (!tickerBySymbol.TryGetValue(quote.Symbol, out var ticker))
            return;
        var symbol = ticker.Id.ToString();
        var time = Core.Instance.TimeUtils.DateTimeUtcNow;
        if (quote.IsFullUpdateQuote)
        {
            var dom = new DOMQuote(symbol, time);
            dom.Bids.AddRange(PoloniexExtensions.ToQuoteLevel2Collection(symbol, time, quote.Bids, PoloniexSide.Bid));
            dom.Asks.AddRange(PoloniexExtensions.ToQuoteLevel2Collection(symbol, time, quote.Asks, PoloniexSide.Ask));
            PushMessage(dom);
        }
        else
        {
            var side = quote.Side == PoloniexSide.Bid ? QuotePriceType.Bid : QuotePriceType.Ask;
            PushMessage(new Level2Quote(side, symbol, $"{quote.Price}", quote.Price, quote.Size, time));
        }
    }

    private void OnOrderUpdate(PoloniexOrder order)
    {
        order.Ticker = tickerBySymbol.GetValueOrDefault(order.Symbol);
        orders[order.OrderId] = order;
        PushMessage(order.ToMessageOpenOrder());
    }

    private void OnOrderClose(PoloniexOrder order)
    {
        orders.Remove(order.OrderId);
        order.Ticker = tickerBySymbol.GetValueOrDefault(order.Symbol);
        if (order.Status == PoloniexOrderStatus.Filled)
            PushMessage(order.ToMessageOpenOrder());
        PushMessage(order.ToMessageClosedOrder());
    }
}
