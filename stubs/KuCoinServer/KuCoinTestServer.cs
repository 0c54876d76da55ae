// Stands in for the KuCoin spot and futures exchanges: the REST endpoints the 014 vendor calls (symbols, futures
// contracts (all, or one by /api/v1/contracts/{symbol}, with the funding of a perpetual: its rate and next funding time,
// which moves on by its interval once passed) and klines, timestamp, klines, trade histories, bullet-public/private tokens, accounts, orders) and the WebSocket feed (welcome, ping/pong, topic
// subscribe/unsubscribe with ack, data messages) on 127.0.0.1. Each token has its own endpoint; only a connection
// opened with a bullet-private token may subscribe the private topics, where the account's order changes are
// pushed (orderChange: open on placing, match/filled on fills, canceled on a cancel by the client or the exchange; a
// spot market order fills at once against the book last published on /spotMarket/level2Depth5:{symbol} (a buy walks the
// asks from the best, a sell the bids, taking the levels; what the book can't fill is canceled), or at its symbol's last
// trade where no book was published, as a futures one does); a spot fill (a market one's or Fill's) is booked into the trade accounts,
// and, for futures orders (on a contract, with leverage), the positions they make (GET /api/v1/positions and
// position.change on /contract/position:{symbol}), whose margin a fill holds out of the futures wallet's available balance
// (released as the position shrinks, the closed part's realised P&L booked into the wallet's equity and available balance; no fee); a changed account row is pushed on /account/balance, a changed futures
// wallet (GET /api/v1/account-overview?currency=) on /contractAccount/wallet (availableBalance.change, orderMargin.change). Private requests are checked like the exchange does:
// KC-API-KEY, KC-API-SIGN = base64(HMAC-SHA256(secret, timestamp + method + path?query + body)), KC-API-PASSPHRASE
// signed with the secret (key version 2).
using System.Collections.Concurrent;
using System.Globalization;
using System.Security.Cryptography;
using System.Text;
using System.Text.Json;
using System.Text.Json.Nodes;
using ExchangeServers;

namespace KuCoinServer;

public sealed class KuCoinTestServer : LocalServer
{
    private sealed record SymbolRow(string Symbol, string Base, string Quote, double MinSize, double MaxSize, double SizeIncrement, double PriceIncrement);
    private sealed record CandleRow(string Symbol, string Type, DateTime Time, double Open, double Close, double High, double Low, double Volume, double Amount);
    private sealed record ContractRow(string Symbol, string Base, string Quote, double Multiplier, double LotSize, double TickSize, double MaxOrderQty, DateTime? Expire);
    private sealed record TradeRow(string Symbol, DateTime Time, double Price, double Size, string Side, long Sequence);
    public sealed record OrderRow(string Id, string Symbol, string Side, string Type, double Price, double Size, long CreatedAt)
    {
        public bool Active { get; set; } = true;
        public double Filled { get; set; }
        public bool Futures { get; init; }
        public double Leverage { get; init; } = 1;
    }

    /// <summary>A futures position: signed contracts and the average entry price.</summary>
    public sealed record PositionRow(string Symbol, double Quantity, double EntryPrice, long OpenedAt);
    private readonly ConcurrentDictionary<string, PositionRow> positions = new();

    public PositionRow Position(string symbol) => positions.GetValueOrDefault(symbol);

    private static readonly string[] PrivateTopics = { "/spotMarket/tradeOrders", "/account/balance", "/contractMarket/tradeOrders", "/contract/position", "/contractAccount/wallet" };
    private const string PRIVATE = "private";
    private readonly ConcurrentDictionary<string, bool> tokens = new();

    private readonly string apiKey, secret, passphrase;
    private readonly List<SymbolRow> symbols = new();
    private readonly List<CandleRow> candles = new();
    private readonly List<ContractRow> contracts = new();
    private readonly List<TradeRow> trades = new();
    private readonly ConcurrentDictionary<(string Currency, string Type), (double Balance, double Holds)> accounts = new();
    private readonly ConcurrentDictionary<string, OrderRow> orders = new();
    private readonly ConcurrentDictionary<string, (double Equity, double Available, double OrderMargin, double Frozen)> wallets = new();
    private readonly ConcurrentDictionary<string, (double Rate, DateTime Next, TimeSpan Interval)> funding = new();
    private readonly ConcurrentDictionary<string, (List<double[]> Bids, List<double[]> Asks)> books = new();
    private readonly ConcurrentDictionary<WebSocketSession, ConcurrentDictionary<string, byte>> subscriptions = new();
    private long nextId;

    public KuCoinTestServer(string apiKey, string secret, string passphrase)
    {
        this.apiKey = apiKey;
        this.secret = secret;
        this.passphrase = passphrase;
    }

    public int RejectedSignatures;

    public IReadOnlyCollection<OrderRow> Orders => orders.Values.ToList();

    public void AddSymbol(string symbol, string baseCurrency, string quoteCurrency, double minSize, double maxSize, double sizeIncrement, double priceIncrement)
    {
        lock (symbols) symbols.Add(new SymbolRow(symbol, baseCurrency, quoteCurrency, minSize, maxSize, sizeIncrement, priceIncrement));
    }

    public void AddContract(string symbol, string baseCurrency, string quoteCurrency, double multiplier, double lotSize, double tickSize, double maxOrderQty, DateTime? expire = null)
    {
        lock (contracts) contracts.Add(new ContractRow(symbol, baseCurrency, quoteCurrency, multiplier, lotSize, tickSize, maxOrderQty, expire));
    }

    /// <summary>Sets the funding of a perpetual contract: its rate, next funding time and funding interval.</summary>
    public void SetFunding(string symbol, double rate, DateTime next, TimeSpan interval) => funding[symbol] = (rate, next, interval);

    /// <summary>A contract's funding now: a funding time that has passed is settled and the next one is an interval later.</summary>
    private (double Rate, DateTime Next, TimeSpan Interval)? Funding(string symbol)
    {
        if (!funding.TryGetValue(symbol, out var f))
            return null;
        while (f.Next <= DateTime.UtcNow)
            f.Next += f.Interval;
        return funding[symbol] = f;
    }

    /// <summary>A kline; for a futures contract the type is the granularity in minutes ("1").</summary>
    public void AddCandle(string symbol, string type, DateTime time, double open, double close, double high, double low, double volume, double amount)
    {
        lock (candles) candles.Add(new CandleRow(symbol, type, time, open, close, high, low, volume, amount));
    }

    public void AddTrade(string symbol, DateTime time, double price, double size, string side)
    {
        lock (trades) trades.Add(new TradeRow(symbol, time, price, size, side, Interlocked.Increment(ref nextId)));
    }

    /// <summary>Sets an account row (a deposit, transfer or trade at the exchange); connected private sessions get the balance change.</summary>
    public void SetAccount(string currency, string type, double balance, double holds = 0, string relation = "transfer")
    {
        accounts[(currency, type)] = (balance, holds);
        PushPrivate("/account/balance", "account.balance", new JsonObject
        {
            ["currency"] = currency, ["total"] = Num(balance), ["available"] = Num(balance - holds), ["hold"] = Num(holds),
            ["relationEvent"] = type + "." + relation, ["time"] = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds().ToString()
        });
    }

    /// <summary>Sets the futures wallet of a margin currency; connected private sessions get its available-balance and order-margin changes.</summary>
    public void SetFuturesAccount(string currency, double equity, double available, double orderMargin, double frozen)
    {
        wallets[currency] = (equity, available, orderMargin, frozen);
        var ts = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds().ToString();
        PushPrivate("/contractAccount/wallet", "availableBalance.change", new JsonObject { ["availableBalance"] = available, ["holdBalance"] = frozen, ["currency"] = currency, ["timestamp"] = ts });
        PushPrivate("/contractAccount/wallet", "orderMargin.change", new JsonObject { ["orderMargin"] = orderMargin, ["currency"] = currency, ["timestamp"] = ts });
    }

    /// <summary>Topics some session subscribed to.</summary>
    public bool IsSubscribed(string topic) => subscriptions.Any(s => s.Key.IsOpen && s.Value.ContainsKey(topic));

    /// <summary>Sends a data message of a topic to the sessions subscribed to it; a spot book (level2Depth5) is kept as the symbol's book, best level first.</summary>
    public void Publish(string topic, string subject, JsonObject data)
    {
        if (topic.StartsWith("/spotMarket/level2Depth5:"))
            books[topic[(topic.IndexOf(':') + 1)..]] = (Levels(data["bids"], -1), Levels(data["asks"], 1));
        var text = new JsonObject { ["type"] = "message", ["topic"] = topic, ["subject"] = subject, ["data"] = data }.ToJsonString();
        foreach (var (session, topics) in subscriptions)
            if (session.IsOpen && topics.ContainsKey(topic))
                session.Send(text);
    }

    private static string Num(double v) => v.ToString(CultureInfo.InvariantCulture);

    private static List<double[]> Levels(JsonNode levels, int sign) => levels!.AsArray()
        .Select(l => new[] { double.Parse(l![0]!.ToString(), CultureInfo.InvariantCulture), double.Parse(l[1]!.ToString(), CultureInfo.InvariantCulture) })
        .OrderBy(l => sign * l[0]).ToList();

    private static HttpResponseData Ok(JsonNode data) => new(200, new JsonObject { ["code"] = "200000", ["data"] = data }.ToJsonString());

    private static HttpResponseData Fail(int status, string code, string msg) => new(status, new JsonObject { ["code"] = code, ["msg"] = msg }.ToJsonString());

    private string Sign(string payload) => Convert.ToBase64String(HMACSHA256.HashData(Encoding.UTF8.GetBytes(secret), Encoding.UTF8.GetBytes(payload)));

    private bool Authorized(HttpRequestData r)
    {
        var target = r.Path + (string.IsNullOrEmpty(r.Query) ? string.Empty : "?" + r.Query);
        bool ok = r.Header("KC-API-KEY") == apiKey
                  && r.Header("KC-API-PASSPHRASE") == Sign(passphrase)
                  && r.Header("KC-API-SIGN") == Sign(r.Header("KC-API-TIMESTAMP") + r.Method.ToUpperInvariant() + target + (r.Body ?? string.Empty));
        if (!ok)
            Interlocked.Increment(ref RejectedSignatures);
        return ok;
    }

    private JsonObject Bullet(bool isPrivate)
    {
        var token = "t" + Interlocked.Increment(ref nextId);
        tokens[token] = isPrivate;
        return new()
        {
            ["token"] = token,
            ["instanceServers"] = new JsonArray(new JsonObject
            {
                ["endpoint"] = WsUrl("/endpoint/" + token), ["protocol"] = "websocket", ["encrypt"] = false, ["pingInterval"] = 18000, ["pingTimeout"] = 10000
            })
        };
    }

    protected override HttpResponseData OnHttp(HttpRequestData r)
    {
        var q = r.QueryParameters;
        switch (r.Method.ToUpperInvariant(), r.Path)
        {
            case ("GET", "/api/v1/timestamp"):
                return Ok(DateTimeOffset.UtcNow.ToUnixTimeMilliseconds());
            case ("GET", "/api/v1/symbols"):
                lock (symbols)
                    return Ok(new JsonArray(symbols.Select(s => (JsonNode)new JsonObject
                    {
                        ["symbol"] = s.Symbol, ["name"] = s.Symbol, ["baseCurrency"] = s.Base, ["quoteCurrency"] = s.Quote,
                        ["baseMinSize"] = Num(s.MinSize), ["baseMaxSize"] = Num(s.MaxSize), ["baseIncrement"] = Num(s.SizeIncrement),
                        ["priceIncrement"] = Num(s.PriceIncrement), ["enableTrading"] = true, ["isMarginEnabled"] = false
                    }).ToArray()));
            case ("GET", "/api/v1/contracts/active"):
                lock (contracts)
                    return Ok(new JsonArray(contracts.Select(ContractJson).ToArray()));
            case ("GET", "/api/v1/kline/query"):
            {
                long from = long.Parse(q.GetValueOrDefault("from", "0")), to = long.Parse(q.GetValueOrDefault("to", "0"));
                lock (candles)
                    return Ok(new JsonArray(candles
                        .Where(c => c.Symbol == q.GetValueOrDefault("symbol") && c.Type == q.GetValueOrDefault("granularity"))
                        .Where(c => { var t = new DateTimeOffset(c.Time).ToUnixTimeMilliseconds(); return t >= from && (to == 0 || t < to); })
                        .OrderBy(c => c.Time)
                        .Select(c => (JsonNode)new JsonArray(new DateTimeOffset(c.Time).ToUnixTimeMilliseconds(), c.Open, c.High, c.Low, c.Close, c.Volume))
                        .ToArray()));
            }
            case ("POST", "/api/v1/bullet-public"):
                return Ok(Bullet(false));
            case ("POST", "/api/v1/bullet-private"):
                return Authorized(r) ? Ok(Bullet(true)) : Fail(401, "400005", "Invalid KC-API-SIGN");
            case ("GET", "/api/v1/market/candles"):
            {
                long start = long.Parse(q.GetValueOrDefault("startAt", "0")), end = long.Parse(q.GetValueOrDefault("endAt", "0"));
                lock (candles)
                    return Ok(new JsonArray(candles
                        .Where(c => c.Symbol == q.GetValueOrDefault("symbol") && c.Type == q.GetValueOrDefault("type"))
                        .Where(c => { var t = new DateTimeOffset(c.Time).ToUnixTimeSeconds(); return t >= start && (end == 0 || t < end); })
                        .OrderByDescending(c => c.Time)
                        .Select(c => (JsonNode)new JsonArray(new DateTimeOffset(c.Time).ToUnixTimeSeconds().ToString(), Num(c.Open), Num(c.Close), Num(c.High), Num(c.Low), Num(c.Volume), Num(c.Amount)))
                        .ToArray()));
            }
            case ("GET", "/api/v1/market/histories"):
                lock (trades)
                    return Ok(new JsonArray(trades.Where(t => t.Symbol == q.GetValueOrDefault("symbol")).Select(t => (JsonNode)new JsonObject
                    {
                        ["sequence"] = t.Sequence.ToString(), ["price"] = Num(t.Price), ["size"] = Num(t.Size), ["side"] = t.Side,
                        ["time"] = new DateTimeOffset(t.Time).ToUnixTimeMilliseconds() * 1_000_000
                    }).ToArray()));
        }

        if (r.Method == "GET" && r.Path.StartsWith("/api/v1/contracts/"))
        {
            lock (contracts)
            {
                var contract = contracts.FirstOrDefault(c => c.Symbol == r.Path["/api/v1/contracts/".Length..]);
                return contract == null ? Fail(400, "100001", "contract not exist") : Ok(ContractJson(contract));
            }
        }

        if (!r.Path.StartsWith("/api/v1/accounts") && !r.Path.StartsWith("/api/v1/orders") && r.Path != "/api/v1/positions" && r.Path != "/api/v1/account-overview")
            return Fail(404, "404000", "Not found");
        if (!Authorized(r))
            return Fail(401, "400005", "Invalid KC-API-SIGN");

        if (r.Method == "GET" && r.Path == "/api/v1/accounts")
            return Ok(new JsonArray(accounts.Select(a => (JsonNode)new JsonObject
            {
                ["id"] = a.Key.Currency + "-" + a.Key.Type, ["currency"] = a.Key.Currency, ["type"] = a.Key.Type,
                ["balance"] = Num(a.Value.Balance), ["available"] = Num(a.Value.Balance - a.Value.Holds), ["holds"] = Num(a.Value.Holds)
            }).ToArray()));

        if (r.Method == "GET" && r.Path == "/api/v1/account-overview")
        {
            // A currency the account holds no futures wallet in is refused.
            var currency = q.GetValueOrDefault("currency");
            if (!wallets.TryGetValue(currency ?? string.Empty, out var w))
                return Fail(400, "100001", "currency not supported");
            return Ok(new JsonObject
            {
                ["accountEquity"] = w.Equity, ["unrealisedPNL"] = 0, ["marginBalance"] = w.Equity, ["positionMargin"] = 0, ["orderMargin"] = w.OrderMargin,
                ["frozenFunds"] = w.Frozen, ["availableBalance"] = w.Available, ["currency"] = currency
            });
        }

        if (r.Method == "GET" && r.Path == "/api/v1/positions")
            return Ok(new JsonArray(positions.Values.Where(p => p.Quantity != 0).Select(p => (JsonNode)PositionJson(p)).ToArray()));

        if (r.Method == "GET" && r.Path == "/api/v1/orders")
            return Ok(new JsonObject { ["items"] = new JsonArray(orders.Values.Where(o => o.Active || q.GetValueOrDefault("status") != "active").Select(OrderJson).ToArray()) });

        if (r.Method == "POST" && r.Path == "/api/v1/orders")
        {
            var body = JsonNode.Parse(r.Body ?? "{}")!.AsObject();
            var symbol = (string)body["symbol"];
            bool futures = contracts.Any(c => c.Symbol == symbol);
            if (!futures && !symbols.Any(s => s.Symbol == symbol))
                return Fail(400, "400100", "Unsupported trading pair");
            if (futures && body["leverage"] == null)
                return Fail(400, "100001", "leverage is required");
            var type = (string)body["type"] ?? "limit";
            var price = type == "limit" ? double.Parse(body["price"]!.ToString(), CultureInfo.InvariantCulture) : double.NaN;
            var size = double.Parse(body["size"]!.ToString(), CultureInfo.InvariantCulture);
            if (futures && size != Math.Floor(size))
                return Fail(400, "100001", "size must be whole contracts");
            TradeRow last;
            lock (trades) last = trades.Where(t => t.Symbol == symbol).MaxBy(t => t.Time);
            var book = futures ? default : books.GetValueOrDefault(symbol);
            if (type == "market" && last == null && book.Asks == null)
                return Fail(400, "400100", "no trade to fill a market order at");
            var order = new OrderRow("o" + Interlocked.Increment(ref nextId), symbol, (string)body["side"], type, price,
                size, DateTimeOffset.UtcNow.ToUnixTimeMilliseconds()) { Futures = futures, Leverage = futures ? double.Parse(body["leverage"]!.ToString(), CultureInfo.InvariantCulture) : 1 };
            orders[order.Id] = order;
            PushOrderChange(order, "open", "open");
            if (type == "market")
                FillMarket(order, book.Asks == null ? new List<double[]> { new[] { last.Price, size } } : order.Side == "buy" ? book.Asks : book.Bids);
            return Ok(new JsonObject { ["orderId"] = order.Id });
        }

        if (r.Method == "DELETE" && r.Path.StartsWith("/api/v1/orders/"))
        {
            var id = r.Path["/api/v1/orders/".Length..];
            if (!orders.TryGetValue(id, out var order) || !order.Active)
                return Fail(400, "400100", "order_not_exist_or_not_allow_to_cancel");
            order.Active = false;
            PushOrderChange(order, "canceled", "done");
            return Ok(new JsonObject { ["cancelledOrderIds"] = new JsonArray(id) });
        }

        return Fail(404, "404000", "Not found");
    }

    private JsonNode ContractJson(ContractRow c)
    {
        var json = new JsonObject
        {
            ["symbol"] = c.Symbol, ["rootSymbol"] = c.Base, ["type"] = c.Expire == null ? "FFWCSX" : "FFICSX", ["baseCurrency"] = c.Base, ["quoteCurrency"] = c.Quote,
            ["multiplier"] = c.Multiplier, ["lotSize"] = c.LotSize, ["tickSize"] = c.TickSize, ["maxOrderQty"] = c.MaxOrderQty, ["isInverse"] = c.Multiplier < 0,
            ["expireDate"] = c.Expire == null ? null : new DateTimeOffset(c.Expire.Value).ToUnixTimeMilliseconds(), ["status"] = "Open", ["maxLeverage"] = 100
        };
        if (Funding(c.Symbol) is { } f)
        {
            json["fundingFeeRate"] = f.Rate;
            json["nextFundingRateDateTime"] = new DateTimeOffset(f.Next).ToUnixTimeMilliseconds();
            json["fundingRateGranularity"] = (long)f.Interval.TotalMilliseconds;
        }

        return json;
    }

    private static JsonNode OrderJson(OrderRow o) => new JsonObject
    {
        ["id"] = o.Id, ["symbol"] = o.Symbol, ["side"] = o.Side, ["type"] = o.Type, ["price"] = double.IsNaN(o.Price) ? "0" : Num(o.Price),
        ["size"] = Num(o.Size), ["dealSize"] = "0", ["isActive"] = o.Active, ["createdAt"] = o.CreatedAt
    };

    /// <summary>The exchange matches an active order (wholly or in part) at a price: the account's private feed gets the match, and "filled" when nothing remains;
    /// a futures fill moves the position, a spot one is booked into the trade accounts (the base size against its value in the quote currency), whose changes are pushed.</summary>
    public void Fill(string orderId, double price, double size)
    {
        var order = orders[orderId];
        if (!order.Active)
            throw new InvalidOperationException("order is not active");
        size = Math.Min(size, order.Size - order.Filled);
        order.Filled += size;
        order.Active = order.Filled < order.Size;
        PushOrderChange(order, "match", "match", new JsonObject
        {
            ["matchPrice"] = Num(price), ["matchSize"] = Num(size), ["tradeId"] = "tr" + Interlocked.Increment(ref nextId), ["liquidity"] = "maker"
        });
        if (!order.Active)
            PushOrderChange(order, "filled", "done");
        if (order.Futures)
        {
            MovePosition(order.Symbol, order.Side == "buy" ? size : -size, price, order.Leverage);
            return;
        }

        SymbolRow symbol;
        lock (symbols) symbol = symbols.First(s => s.Symbol == order.Symbol);
        double sign = order.Side == "buy" ? 1 : -1;
        foreach (var (currency, change) in new[] { (symbol.Base, sign * size), (symbol.Quote, -sign * size * price) })
        {
            var (balance, holds) = accounts.GetValueOrDefault((currency, "trade"));
            SetAccount(currency, "trade", balance + change, holds, "setted");
        }
    }

    /// <summary>A market order fills at once against the levels (price, size) given, best first, taking from each what it
    /// fills; what they can't fill is canceled.</summary>
    private void FillMarket(OrderRow order, List<double[]> levels)
    {
        lock (levels)
            while (order.Active && levels.Count > 0)
            {
                var (price, size) = (levels[0][0], Math.Min(levels[0][1], order.Size - order.Filled));
                if ((levels[0][1] -= size) <= 0)
                    levels.RemoveAt(0);
                Fill(order.Id, price, size);
            }
        if (order.Active)
            CancelAtExchange(order.Id);
    }

    /// <summary>A futures fill moves the position; its margin (value at entry / leverage) is held out of the wallet's available balance, and released as it shrinks,
    /// the closed part's realised P&amp;L booked into the wallet's equity and available balance.</summary>
    private void MovePosition(string symbol, double signed, double price, double leverage)
    {
        var now = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds();
        var old = positions.GetValueOrDefault(symbol) ?? new PositionRow(symbol, 0, 0, now);
        var quantity = old.Quantity + signed;
        // Adding to the position averages the entry; reducing keeps it; crossing zero starts at the fill price.
        var entry = quantity == 0 ? 0 : Math.Sign(quantity) != Math.Sign(old.Quantity) ? price
            : Math.Abs(quantity) > Math.Abs(old.Quantity) ? (old.Quantity * old.EntryPrice + signed * price) / quantity : old.EntryPrice;
        var row = new PositionRow(symbol, quantity, entry, old.Quantity == 0 ? now : old.OpenedAt);
        positions[symbol] = row;
        ContractRow contract;
        lock (contracts) contract = contracts.First(c => c.Symbol == symbol);
        double Margin(PositionRow p) => p.Quantity == 0 ? 0 : Math.Abs(p.Quantity) * (contract.Multiplier < 0 ? -contract.Multiplier / p.EntryPrice : contract.Multiplier * p.EntryPrice) / leverage;
        var currency = contract.Multiplier < 0 ? contract.Base : contract.Quote;
        // The part closed (signed as the old position) realises its P&L at the fill price, in the margin currency.
        var closed = Math.Sign(signed) == -Math.Sign(old.Quantity) ? Math.Sign(old.Quantity) * Math.Min(Math.Abs(signed), Math.Abs(old.Quantity)) : 0;
        var pnl = closed == 0 ? 0 : closed * (contract.Multiplier < 0 ? -contract.Multiplier * (1 / old.EntryPrice - 1 / price) : contract.Multiplier * (price - old.EntryPrice));
        if (wallets.TryGetValue(currency, out var w))
            SetFuturesAccount(currency, w.Equity + pnl, w.Available - Margin(row) + Margin(old) + pnl, w.OrderMargin, w.Frozen);
        var data = PositionJson(row);
        data["changeReason"] = "positionChange";
        PushPrivate("/contract/position:" + symbol, "position.change", data);
    }

    private static JsonObject PositionJson(PositionRow p) => new()
    {
        ["id"] = "p-" + p.Symbol, ["symbol"] = p.Symbol, ["currentQty"] = p.Quantity, ["avgEntryPrice"] = p.EntryPrice, ["isOpen"] = p.Quantity != 0,
        ["openingTimestamp"] = p.OpenedAt, ["settleCurrency"] = "USDT", ["realLeverage"] = 1
    };

    private void PushPrivate(string topic, string subject, JsonObject data)
    {
        var text = new JsonObject { ["type"] = "message", ["topic"] = topic, ["subject"] = subject, ["channelType"] = PRIVATE, ["data"] = data }.ToJsonString();
        foreach (var (session, topics) in subscriptions)
            if (session.IsOpen && session.State.ContainsKey(PRIVATE) && topics.ContainsKey(topic))
                session.Send(text);
    }

    /// <summary>The exchange cancels an active order itself (e.g. self-trade prevention or expiry).</summary>
    public void CancelAtExchange(string orderId)
    {
        var order = orders[orderId];
        if (!order.Active)
            throw new InvalidOperationException("order is not active");
        order.Active = false;
        PushOrderChange(order, "canceled", "done");
    }

    private void PushOrderChange(OrderRow o, string type, string status, JsonObject extra = null)
    {
        var data = new JsonObject
        {
            ["symbol"] = o.Symbol, ["orderType"] = o.Type, ["side"] = o.Side, ["orderId"] = o.Id, ["type"] = type, ["status"] = status,
            ["orderTime"] = o.CreatedAt, ["size"] = Num(o.Size), ["filledSize"] = Num(o.Filled), ["remainSize"] = Num(o.Active ? o.Size - o.Filled : 0),
            ["ts"] = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds() * 1_000_000
        };
        if (!double.IsNaN(o.Price))
            data["price"] = Num(o.Price);
        foreach (var (key, value) in extra ?? new JsonObject())
            data[key] = value?.DeepClone();
        PushPrivate(o.Futures ? "/contractMarket/tradeOrders" : "/spotMarket/tradeOrders", "orderChange", data);
    }

    protected override void OnConnected(WebSocketSession session)
    {
        // The token is the last segment of the endpoint the bullet gave; an unknown token is refused.
        if (!tokens.TryGetValue(session.Path[(session.Path.LastIndexOf('/') + 1)..], out var isPrivate))
        {
            session.Drop();
            return;
        }

        if (isPrivate)
            session.State[PRIVATE] = true;
        subscriptions[session] = new ConcurrentDictionary<string, byte>();
        session.Send(new JsonObject { ["id"] = "w" + Interlocked.Increment(ref nextId), ["type"] = "welcome" }.ToJsonString());
    }

    private static IEnumerable<string> Split(string topic)
    {
        int colon = topic.IndexOf(':');
        return colon < 0 ? new[] { topic } : topic[(colon + 1)..].Split(',').Select(s => topic[..(colon + 1)] + s);
    }

    protected override void OnMessage(WebSocketSession session, string text)
    {
        var m = JsonNode.Parse(text)!.AsObject();
        var id = (string)m["id"];
        var topics = subscriptions.GetOrAdd(session, _ => new ConcurrentDictionary<string, byte>());
        switch ((string)m["type"])
        {
            case "ping":
                session.Send(new JsonObject { ["id"] = id, ["type"] = "pong" }.ToJsonString());
                break;
            case "subscribe" when PrivateTopics.Contains(((string)m["topic"]).Split(':')[0]) && !session.State.ContainsKey(PRIVATE):
                session.Send(new JsonObject { ["id"] = id, ["type"] = "error", ["code"] = 401, ["data"] = "token is not private" }.ToJsonString());
                break;
            case "subscribe":
                // "prefix:a,b" subscribes the topic of each of a and b.
                foreach (var topic in Split((string)m["topic"]))
                    topics[topic] = 0;
                if ((bool?)m["response"] == true)
                    session.Send(new JsonObject { ["id"] = id, ["type"] = "ack" }.ToJsonString());
                break;
            case "unsubscribe":
                foreach (var topic in Split((string)m["topic"]))
                    topics.TryRemove(topic, out _);
                if ((bool?)m["response"] == true)
                    session.Send(new JsonObject { ["id"] = id, ["type"] = "ack" }.ToJsonString());
                break;
        }
    }
}
