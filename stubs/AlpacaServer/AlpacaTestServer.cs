// Stands in for: the Alpaca broker's servers (trading REST API, market data REST API, the trading stream and the
// stock and crypto data streams). A small server on 127.0.0.1 (free port) that holds assets, an account, orders,
// positions, fills, option contracts, trades and quotes: REST requests must carry the key headers; orders are kept
// and filled (mended: market orders and limit orders that cross at once at the quote's ask or bid, at the last trade
// price only where no quote is set), each change goes out on the trading stream as a trade update and moves the position and the cash; history pages are cut from the held trades (bars are built from them);
// pushed quotes, trades, bars and books reach the data stream sessions that subscribed to them.
using System.Collections.Concurrent;
using System.Globalization;
using System.Text.Json;
using System.Text.Json.Nodes;
using ExchangeServers;

namespace AlpacaServer;

public sealed class AlpacaTestServer : LocalServer
{
    public sealed record Trade(DateTime Time, decimal Price, decimal Size, string[] Conditions);

    private sealed class Position
    {
        public JsonObject Asset;
        public decimal Quantity;
        public decimal AveragePrice;
    }

    private readonly string keyId;
    private readonly string secret;
    private readonly object sync = new();
    private readonly List<JsonObject> assets = new();
    private readonly List<JsonObject> orders = new();
    private readonly List<JsonObject> activities = new();
    private readonly List<JsonObject> optionContracts = new();
    private readonly Dictionary<string, Position> positions = new();
    private readonly ConcurrentDictionary<string, List<Trade>> trades = new();
    private readonly ConcurrentDictionary<string, JsonObject> quotes = new();
    private readonly ConcurrentDictionary<string, JsonObject> books = new();

    public AlpacaTestServer(string keyId, string secret)
    {
        this.keyId = keyId;
        this.secret = secret;
    }

    public string Url => HttpUrl;
    public Guid AccountId { get; } = Guid.NewGuid();
    public decimal Cash { get; set; } = 100000m;
    public bool AccountBlocked { get; set; }
    public bool MarketOpen { get; set; } = true;
    public int PageSize { get; set; } = 1000;

    /// <summary>Requests answered per path (without query), to see what the client asked.</summary>
    public ConcurrentDictionary<string, int> Requests { get; } = new();

    public Guid AddAsset(string symbol, string name, string assetClass = "us_equity", string exchange = "NASDAQ", bool tradable = true, decimal? minTradeIncrement = null)
    {
        var id = Guid.NewGuid();
        lock (sync)
            assets.Add(new JsonObject
            {
                ["id"] = id.ToString(), ["class"] = assetClass, ["exchange"] = exchange, ["symbol"] = symbol, ["name"] = name,
                ["status"] = "active", ["tradable"] = tradable, ["marginable"] = true, ["shortable"] = true, ["easy_to_borrow"] = true,
                ["fractionable"] = true, ["min_trade_increment"] = minTradeIncrement?.ToString(CultureInfo.InvariantCulture)
            });
        return id;
    }

    public void AddOptionContract(string underlying, string symbol, string type, decimal strike, DateOnly expiration)
    {
        lock (sync)
        {
            var asset = Asset(underlying);
            optionContracts.Add(new JsonObject
            {
                ["id"] = Guid.NewGuid().ToString(), ["symbol"] = symbol, ["name"] = $"{underlying} {expiration:MMM dd yyyy} {strike} {type}",
                ["status"] = "active", ["tradable"] = true, ["underlying_symbol"] = underlying, ["underlying_asset_id"] = (string)asset["id"],
                ["type"] = type, ["strike_price"] = Text(strike), ["expiration_date"] = expiration.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
            });
        }
    }

    public void AddTrade(string symbol, DateTime time, decimal price, decimal size, params string[] conditions)
    {
        var list = trades.GetOrAdd(symbol, _ => new List<Trade>());
        lock (list)
        {
            list.Add(new Trade(time, price, size, conditions));
            list.Sort((a, b) => a.Time.CompareTo(b.Time));
        }
    }

    public void SetQuote(string symbol, DateTime time, decimal bid, decimal bidSize, decimal ask, decimal askSize)
        => quotes[symbol] = QuoteJson(symbol, time, bid, bidSize, ask, askSize);

    /// <summary>Sets the latest quote and sends it to the sessions subscribed to the symbol's quotes.</summary>
    public void PushQuote(string symbol, DateTime time, decimal bid, decimal bidSize, decimal ask, decimal askSize)
    {
        SetQuote(symbol, time, bid, bidSize, ask, askSize);
        Push("quotes", symbol, quotes[symbol]);
    }

    /// <summary>Holds the trade and sends it to the sessions subscribed to the symbol's trades.</summary>
    public void PushTrade(string symbol, DateTime time, decimal price, decimal size, params string[] conditions)
    {
        AddTrade(symbol, time, price, size, conditions);
        Push("trades", symbol, TradeJson(symbol, new Trade(time, price, size, conditions)));
    }

    /// <summary>Sends a minute bar ("bars") or a day bar ("dailyBars") to the subscribed sessions.</summary>
    public void PushBar(string channel, string symbol, DateTime time, decimal open, decimal high, decimal low, decimal close, decimal volume)
        => Push(channel, symbol, new JsonObject
        {
            ["T"] = channel == "bars" ? "b" : "d", ["S"] = symbol, ["t"] = Time(time), ["o"] = open, ["h"] = high, ["l"] = low, ["c"] = close,
            ["v"] = volume, ["n"] = 1
        });

    public void PushOrderBook(string symbol, DateTime time, bool reset, (decimal Price, decimal Size)[] bids, (decimal Price, decimal Size)[] asks)
    {
        var book = new JsonObject
        {
            ["T"] = "o", ["S"] = symbol, ["t"] = Time(time), ["r"] = reset,
            ["b"] = new JsonArray(bids.Select(l => (JsonNode)new JsonObject { ["p"] = l.Price, ["s"] = l.Size }).ToArray()),
            ["a"] = new JsonArray(asks.Select(l => (JsonNode)new JsonObject { ["p"] = l.Price, ["s"] = l.Size }).ToArray())
        };
        if (reset)
            books[symbol] = book;
        Push("orderbooks", symbol, book);
    }

    public bool IsSubscribed(string channel, string symbol)
        => Sessions.Any(s => s.State.TryGetValue("subs", out var subs) && ((ConcurrentDictionary<string, byte>)subs).ContainsKey(channel + "." + symbol));

    /// <summary>Sets a position as if filled before (signed quantity: negative is short).</summary>
    public void SetPosition(string symbol, decimal quantity, decimal averagePrice)
    {
        lock (sync)
            positions[symbol] = new Position { Asset = Asset(symbol), Quantity = quantity, AveragePrice = averagePrice };
    }

    public JsonObject[] Orders
    {
        get
        {
            lock (sync)
                return orders.Select(o => (JsonObject)o.DeepClone()).ToArray();
        }
    }

    public decimal PositionQuantity(string symbol)
    {
        lock (sync)
            return positions.TryGetValue(symbol, out var p) ? p.Quantity : 0;
    }

    /// <summary>Fills (part of) a working order at the price: the order, position, cash and activities change and a trade update goes out.</summary>
    public void Fill(Guid orderId, decimal price, decimal quantity)
    {
        JsonObject update;
        lock (sync)
        {
            var order = orders.Single(o => (string)o["id"] == orderId.ToString());
            var now = DateTime.UtcNow;
            var filled = Number(order["filled_qty"]);
            var total = Number(order["qty"]);
            var average = order["filled_avg_price"] == null ? 0 : Number(order["filled_avg_price"]);
            var newFilled = filled + quantity;
            order["filled_avg_price"] = Text((average * filled + price * quantity) / newFilled);
            order["filled_qty"] = Text(newFilled);
            order["status"] = newFilled >= total ? "filled" : "partially_filled";
            order["updated_at"] = Time(now);
            if (newFilled >= total)
                order["filled_at"] = Time(now);

            var symbol = (string)order["symbol"];
            var signed = (string)order["side"] == "buy" ? quantity : -quantity;
            if (!positions.TryGetValue(symbol, out var position))
                positions[symbol] = position = new Position { Asset = Asset(symbol) };
            if (position.Quantity == 0 || Math.Sign(position.Quantity) == Math.Sign(signed))
                position.AveragePrice = (position.AveragePrice * Math.Abs(position.Quantity) + price * quantity) / (Math.Abs(position.Quantity) + quantity);
            else if (Math.Abs(signed) > Math.Abs(position.Quantity))
                position.AveragePrice = price;
            position.Quantity += signed;
            var positionQuantity = position.Quantity;
            if (position.Quantity == 0)
                positions.Remove(symbol);
            Cash -= signed * price;

            activities.Add(new JsonObject
            {
                ["id"] = now.ToString("yyyyMMddHHmmssfff", CultureInfo.InvariantCulture) + "::" + Guid.NewGuid(), ["activity_type"] = "FILL",
                ["transaction_time"] = Time(now), ["type"] = newFilled >= total ? "fill" : "partial_fill", ["price"] = Text(price),
                ["qty"] = Text(quantity), ["side"] = (string)order["side"], ["symbol"] = symbol, ["leaves_qty"] = Text(total - newFilled),
                ["cum_qty"] = Text(newFilled), ["order_id"] = (string)order["id"]
            });
            update = new JsonObject
            {
                ["event"] = newFilled >= total ? "fill" : "partial_fill", ["execution_id"] = Guid.NewGuid().ToString(), ["timestamp"] = Time(now),
                ["price"] = Text(price), ["qty"] = Text(quantity), ["position_qty"] = Text(positionQuantity), ["order"] = order.DeepClone()
            };
        }
        TradeUpdate(update);
    }

    protected override HttpResponseData OnHttp(HttpRequestData request)
    {
        Requests.AddOrUpdate(request.Path, 1, (_, n) => n + 1);
        if (request.Header("APCA-API-KEY-ID") != keyId || request.Header("APCA-API-SECRET-KEY") != secret)
            return Error(401, 40110000, "request is not authorized");

        var path = request.Path.Trim('/').Split('/');
        var query = request.QueryParameters;
        lock (sync)
        {
            switch (request.Method, path)
            {
                case ("GET", ["v2", "assets"]):
                    return Ok(new JsonArray(assets
                        .Where(a => !query.TryGetValue("status", out var s) || (string)a["status"] == s)
                        .Where(a => !query.TryGetValue("asset_class", out var c) || (string)a["class"] == c)
                        .Select(a => a.DeepClone()).ToArray()));
                case ("GET", ["v2", "account"]):
                    return Ok(AccountJson());
                case ("GET", ["v2", "clock"]):
                    var today = DateTime.UtcNow.Date;
                    return Ok(new JsonObject
                    {
                        ["timestamp"] = Time(DateTime.UtcNow), ["is_open"] = MarketOpen,
                        ["next_open"] = Time(today.AddDays(1).AddHours(14.5)), ["next_close"] = Time(today.AddHours(21))
                    });
                case ("GET", ["v2", "orders"]):
                    var open = !query.TryGetValue("status", out var status) || status == "open";
                    return Ok(new JsonArray(orders.Where(o => !open || IsOpen(o)).Select(o => o.DeepClone()).ToArray()));
                case ("POST", ["v2", "orders"]):
                    return NewOrder(JsonNode.Parse(request.Body).AsObject());
                case ("DELETE", ["v2", "orders", var id]):
                    return CancelOrder(id);
                case ("GET", ["v2", "positions"]):
                    return Ok(new JsonArray(positions.Values.Select(PositionJson).ToArray()));
                case ("GET", ["v2", "positions", var symbol]):
                    return FindPosition(symbol) is { } found ? Ok(PositionJson(found)) : Error(404, 40410000, "position does not exist");
                case ("DELETE", ["v2", "positions", var symbol]):
                    return ClosePosition(symbol, query.TryGetValue("qty", out var qty) ? Number(qty) : null);
                case ("GET", ["v2", "options", "contracts"]):
                    var underlyings = query.TryGetValue("underlying_symbols", out var u) ? u.Split(',') : Array.Empty<string>();
                    return Ok(new JsonObject
                    {
                        ["option_contracts"] = new JsonArray(optionContracts.Where(c => underlyings.Contains((string)c["underlying_symbol"])).Select(c => c.DeepClone()).ToArray()),
                        ["next_page_token"] = null
                    });
                case ("GET", ["v2", "account", "activities"]):
                    var sorted = activities.OrderBy(a => (string)a["transaction_time"], StringComparer.Ordinal);
                    return Ok(new JsonArray((query.TryGetValue("direction", out var d) && d == "desc" ? sorted.Reverse() : sorted).Select(a => a.DeepClone()).ToArray()));
                case ("GET", ["v2", "stocks", var symbol, "quotes", "latest"]):
                    return quotes.TryGetValue(symbol, out var quote) ? Ok(new JsonObject { ["symbol"] = symbol, ["quote"] = quote.DeepClone() }) : Error(404, 40410000, "no quote found for " + symbol);
                case ("GET", ["v2", "stocks", var symbol, "trades", "latest"]):
                    return LastTrade(symbol) is { } last ? Ok(new JsonObject { ["symbol"] = symbol, ["trade"] = TradeJson(symbol, last) }) : Error(404, 40410000, "no trade found for " + symbol);
                case ("GET", ["v2", "stocks", "trades"]):
                case ("GET", ["v1beta3", "crypto", "us", "trades"]):
                    return History(query, "trades");
                case ("GET", ["v2", "stocks", "bars"]):
                case ("GET", ["v1beta3", "crypto", "us", "bars"]):
                    return History(query, "bars");
                case ("GET", ["v1beta3", "crypto", "us", "latest", var what]):
                    return Latest(what, query["symbols"].Split(','));
            }
        }

        return Error(404, 40410000, "endpoint not found");
    }

    private HttpResponseData NewOrder(JsonObject body)
    {
        var symbol = (string)body["symbol"];
        var asset = Asset(symbol);
        if (asset == null)
            return Error(422, 40010001, $"asset \"{symbol}\" not found");
        if (!(bool)asset["tradable"])
            return Error(403, 40310000, $"asset \"{symbol}\" is not tradable");
        var type = (string)body["type"];
        if (type is "limit" or "stop_limit" && body["limit_price"] == null)
            return Error(422, 40010001, "limit orders require a limit price");
        if (type is "stop" or "stop_limit" && body["stop_price"] == null)
            return Error(422, 40010001, "stop orders require a stop price");

        var order = CreateOrder(asset, body);
        if (type is "market" or "limit")
            ScheduleMarketFill(order);
        return Ok(order.DeepClone());
    }

    private JsonObject CreateOrder(JsonObject asset, JsonObject body)
    {
        var now = Time(DateTime.UtcNow);
        var order = new JsonObject
        {
            ["id"] = Guid.NewGuid().ToString(), ["client_order_id"] = (string)body["client_order_id"] ?? Guid.NewGuid().ToString(),
            ["created_at"] = now, ["updated_at"] = now, ["submitted_at"] = now, ["asset_id"] = (string)asset["id"],
            ["symbol"] = (string)asset["symbol"], ["asset_class"] = (string)asset["class"], ["qty"] = (string)body["qty"], ["filled_qty"] = "0",
            ["order_class"] = (string)body["order_class"] ?? "simple", ["type"] = (string)body["type"], ["side"] = (string)body["side"],
            ["time_in_force"] = (string)body["time_in_force"], ["limit_price"] = (string)body["limit_price"], ["stop_price"] = (string)body["stop_price"],
            ["status"] = "new", ["extended_hours"] = (bool?)body["extended_hours"] ?? false
        };
        var legs = new JsonArray();
        var exitSide = (string)body["side"] == "buy" ? "sell" : "buy";
        if (body["take_profit"] is JsonObject takeProfit)
            legs.Add(new JsonObject { ["id"] = Guid.NewGuid().ToString(), ["symbol"] = order["symbol"]!.DeepClone(), ["type"] = "limit", ["side"] = exitSide, ["qty"] = order["qty"]!.DeepClone(), ["filled_qty"] = "0", ["time_in_force"] = order["time_in_force"]!.DeepClone(), ["limit_price"] = takeProfit["limit_price"]!.DeepClone(), ["status"] = "held" });
        if (body["stop_loss"] is JsonObject stopLoss)
            legs.Add(new JsonObject { ["id"] = Guid.NewGuid().ToString(), ["symbol"] = order["symbol"]!.DeepClone(), ["type"] = "stop", ["side"] = exitSide, ["qty"] = order["qty"]!.DeepClone(), ["filled_qty"] = "0", ["time_in_force"] = order["time_in_force"]!.DeepClone(), ["stop_price"] = stopLoss["stop_price"]!.DeepClone(), ["status"] = "held" });
        if (legs.Count > 0)
            order["legs"] = legs;
        orders.Add(order);
        TradeUpdate(new JsonObject { ["event"] = "new", ["timestamp"] = now, ["order"] = order.DeepClone() });
        return order;
    }

    private void ScheduleMarketFill(JsonObject order)
    {
        var id = Guid.Parse((string)order["id"]);
        var symbol = (string)order["symbol"];
        var quantity = Number(order["qty"]);
        var buy = (string)order["side"] == "buy";
        var price = quotes.TryGetValue(symbol, out var quote) ? (decimal)quote[buy ? "ap" : "bp"] : LastTrade(symbol)?.Price;
        var limit = (string)order["limit_price"];
        if (price != null && (limit == null || (buy ? price <= Number(limit) : price >= Number(limit))))
            _ = Task.Delay(50).ContinueWith(_ => Fill(id, price.Value, quantity));
    }

    private HttpResponseData CancelOrder(string id)
    {
        var order = orders.FirstOrDefault(o => (string)o["id"] == id);
        if (order == null)
            return Error(404, 40410000, "order not found");
        if (!IsOpen(order))
            return Error(422, 42210000, $"order is already in \"{(string)order["status"]}\" state");
        var now = Time(DateTime.UtcNow);
        order["status"] = "canceled";
        order["canceled_at"] = now;
        order["updated_at"] = now;
        TradeUpdate(new JsonObject { ["event"] = "canceled", ["timestamp"] = now, ["order"] = order.DeepClone() });
        return new HttpResponseData(204, string.Empty);
    }

    private HttpResponseData ClosePosition(string symbol, decimal? quantity)
    {
        var position = FindPosition(symbol);
        if (position == null)
            return Error(404, 40410000, "position does not exist");
        var body = new JsonObject
        {
            ["symbol"] = (string)position.Asset["symbol"], ["qty"] = Text(quantity ?? Math.Abs(position.Quantity)),
            ["side"] = position.Quantity > 0 ? "sell" : "buy", ["type"] = "market", ["time_in_force"] = "day"
        };
        var order = CreateOrder(position.Asset, body);
        ScheduleMarketFill(order);
        return Ok(order.DeepClone());
    }

    private HttpResponseData History(IReadOnlyDictionary<string, string> query, string kind)
    {
        var symbol = query["symbols"];
        var start = query.TryGetValue("start", out var s) ? ParseTime(s) : DateTime.MinValue;
        var end = query.TryGetValue("end", out var e) ? ParseTime(e) : DateTime.MaxValue;
        var held = trades.TryGetValue(symbol, out var list) ? Snapshot(list) : new List<Trade>();

        List<JsonObject> items;
        if (kind == "trades")
            items = held.Where(t => t.Time >= start && t.Time <= end).Select(t => TradeJson(null, t)).ToList();
        else
        {
            var frame = TimeFrame(query["timeframe"]);
            items = held
                .GroupBy(t => Bucket(t.Time, frame))
                .Where(g => g.Key >= start && g.Key <= end)
                .OrderBy(g => g.Key)
                .Select(g => new JsonObject
                {
                    ["t"] = Time(g.Key), ["o"] = g.First().Price, ["h"] = g.Max(t => t.Price), ["l"] = g.Min(t => t.Price),
                    ["c"] = g.Last().Price, ["v"] = g.Sum(t => t.Size), ["n"] = g.Count()
                })
                .ToList();
        }

        var page = items.Take(PageSize).ToArray();
        return Ok(new JsonObject
        {
            [kind] = new JsonObject { [symbol] = new JsonArray(page.Cast<JsonNode>().ToArray()) },
            ["next_page_token"] = items.Count > PageSize ? Convert.ToBase64String(Guid.NewGuid().ToByteArray()) : null
        });
    }

    private HttpResponseData Latest(string what, string[] symbols)
    {
        var result = new JsonObject();
        foreach (var symbol in symbols)
        {
            JsonNode item = what switch
            {
                "quotes" => quotes.TryGetValue(symbol, out var q) ? q.DeepClone() : null,
                "trades" => LastTrade(symbol) is { } t ? TradeJson(symbol, t) : null,
                "orderbooks" => books.TryGetValue(symbol, out var b) ? b.DeepClone() : null,
                _ => null
            };
            if (item != null)
                result[symbol] = item;
        }
        return Ok(new JsonObject { [what] = result });
    }

    protected override void OnConnected(WebSocketSession session)
    {
        session.State["subs"] = new ConcurrentDictionary<string, byte>();
        if (session.Path != "/stream")
            session.Send("[{\"T\":\"success\",\"msg\":\"connected\"}]");
    }

    protected override void OnMessage(WebSocketSession session, string text)
    {
        var message = JsonNode.Parse(text)!.AsObject();
        var action = (string)message["action"];
        var trading = session.Path == "/stream";
        if (action == "auth")
        {
            var authorized = (string)message["key"] == keyId && (string)message["secret"] == secret;
            if (authorized)
                session.State["auth"] = true;
            session.Send(trading
                ? $"{{\"stream\":\"authorization\",\"data\":{{\"status\":\"{(authorized ? "authorized" : "unauthorized")}\",\"action\":\"authenticate\"}}}}"
                : authorized ? "[{\"T\":\"success\",\"msg\":\"authenticated\"}]" : "[{\"T\":\"error\",\"code\":402,\"msg\":\"auth failed\"}]");
            return;
        }

        if (!session.State.ContainsKey("auth"))
        {
            session.Send(trading ? "{\"stream\":\"authorization\",\"data\":{\"status\":\"unauthorized\"}}" : "[{\"T\":\"error\",\"code\":401,\"msg\":\"not authenticated\"}]");
            return;
        }

        if (trading && action == "listen")
        {
            session.State["listen"] = true;
            session.Send("{\"stream\":\"listening\",\"data\":{\"streams\":[\"trade_updates\"]}}");
            return;
        }

        if (action is "subscribe" or "unsubscribe")
        {
            var subs = (ConcurrentDictionary<string, byte>)session.State["subs"];
            foreach (var channel in new[] { "trades", "quotes", "bars", "dailyBars", "orderbooks" })
                if (message[channel] is JsonArray symbols)
                    foreach (var symbol in symbols.Select(n => (string)n))
                        if (action == "subscribe")
                            subs[channel + "." + symbol] = 0;
                        else
                            subs.TryRemove(channel + "." + symbol, out _);
            session.Send("[{\"T\":\"subscription\"}]");
        }
    }

    private void Push(string channel, string symbol, JsonObject item)
    {
        var text = new JsonArray(item.DeepClone()).ToJsonString();
        foreach (var session in Sessions.Where(s => s.State.TryGetValue("subs", out var subs) && ((ConcurrentDictionary<string, byte>)subs).ContainsKey(channel + "." + symbol)))
            session.Send(text);
    }

    private void TradeUpdate(JsonObject data)
    {
        var text = new JsonObject { ["stream"] = "trade_updates", ["data"] = data }.ToJsonString();
        foreach (var session in Sessions.Where(s => s.State.ContainsKey("listen")))
            session.Send(text);
    }

    private JsonObject AccountJson() => new()
    {
        ["id"] = AccountId.ToString(), ["account_number"] = "PA" + AccountId.ToString("N")[..10].ToUpperInvariant(), ["status"] = "ACTIVE",
        ["currency"] = "USD", ["cash"] = Text(Cash), ["buying_power"] = Text(Cash * 2), ["regt_buying_power"] = Text(Cash * 2),
        ["initial_margin"] = "0", ["maintenance_margin"] = "0", ["last_maintenance_margin"] = "0", ["last_equity"] = Text(Cash),
        ["equity"] = Text(Cash), ["shorting_enabled"] = true, ["trading_blocked"] = false, ["account_blocked"] = AccountBlocked,
        ["trade_suspended_by_user"] = false
    };

    private JsonObject PositionJson(Position position)
    {
        var symbol = (string)position.Asset["symbol"];
        var price = LastTrade(symbol)?.Price ?? position.AveragePrice;
        var cost = position.AveragePrice * position.Quantity;
        var profit = (price - position.AveragePrice) * position.Quantity;
        return new JsonObject
        {
            ["asset_id"] = (string)position.Asset["id"], ["symbol"] = symbol.Replace("/", string.Empty), ["exchange"] = (string)position.Asset["exchange"],
            ["asset_class"] = (string)position.Asset["class"], ["avg_entry_price"] = Text(position.AveragePrice), ["qty"] = Text(position.Quantity),
            ["side"] = position.Quantity >= 0 ? "long" : "short", ["market_value"] = Text(price * position.Quantity), ["cost_basis"] = Text(cost),
            ["unrealized_pl"] = Text(profit), ["unrealized_plpc"] = Text(cost == 0 ? 0 : profit / Math.Abs(cost)), ["current_price"] = Text(price)
        };
    }

    private Position FindPosition(string symbol)
        => positions.Values.FirstOrDefault(p => (string)p.Asset["symbol"] == symbol || ((string)p.Asset["symbol"]).Replace("/", string.Empty) == symbol);

    private JsonObject Asset(string symbol) => assets.FirstOrDefault(a => (string)a["symbol"] == symbol);

    private static bool IsOpen(JsonObject order) => (string)order["status"] is "new" or "accepted" or "partially_filled" or "pending_new" or "held";

    private Trade LastTrade(string symbol) => trades.TryGetValue(symbol, out var list) ? Snapshot(list).LastOrDefault() : null;

    private static List<Trade> Snapshot(List<Trade> list)
    {
        lock (list)
            return list.ToList();
    }

    private static JsonObject QuoteJson(string symbol, DateTime time, decimal bid, decimal bidSize, decimal ask, decimal askSize) => new()
    {
        ["T"] = "q", ["S"] = symbol, ["t"] = Time(time), ["bp"] = bid, ["bs"] = bidSize, ["ap"] = ask, ["as"] = askSize
    };

    private static JsonObject TradeJson(string symbol, Trade trade)
    {
        var json = new JsonObject
        {
            ["t"] = Time(trade.Time), ["p"] = trade.Price, ["s"] = trade.Size,
            ["c"] = new JsonArray(trade.Conditions.Select(c => (JsonNode)c).ToArray())
        };
        if (symbol != null)
        {
            json["T"] = "t";
            json["S"] = symbol;
        }
        return json;
    }

    private static (int Amount, string Unit) TimeFrame(string text)
    {
        var digits = new string(text.TakeWhile(char.IsDigit).ToArray());
        return (int.Parse(digits, CultureInfo.InvariantCulture), text[digits.Length..]);
    }

    private static DateTime Bucket(DateTime time, (int Amount, string Unit) frame) => frame.Unit switch
    {
        "Min" => new DateTime(time.Ticks - time.Ticks % (TimeSpan.TicksPerMinute * frame.Amount), DateTimeKind.Utc),
        "Hour" => new DateTime(time.Ticks - time.Ticks % (TimeSpan.TicksPerHour * frame.Amount), DateTimeKind.Utc),
        "Day" => time.Date,
        "Week" => time.Date.AddDays(-(((int)time.DayOfWeek + 6) % 7)),
        "Month" => new DateTime(time.Year, time.Month, 1, 0, 0, 0, DateTimeKind.Utc),
        _ => throw new ArgumentException("unknown time frame " + frame.Unit)
    };

    private static string Time(DateTime time) => DateTime.SpecifyKind(time, DateTimeKind.Utc).ToString("yyyy-MM-dd'T'HH:mm:ss.fffffff'Z'", CultureInfo.InvariantCulture);

    private static DateTime ParseTime(string text) => DateTime.Parse(text, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal | DateTimeStyles.AssumeUniversal);

    private static string Text(decimal value) => value.ToString(CultureInfo.InvariantCulture);

    private static decimal Number(JsonNode node) => Number((string)node);

    private static decimal Number(string text) => decimal.Parse(text, CultureInfo.InvariantCulture);

    private static HttpResponseData Ok(JsonNode body) => new(200, body.ToJsonString());

    private static HttpResponseData Error(int status, int code, string message)
        => new(status, new JsonObject { ["code"] = code, ["message"] = message }.ToJsonString());
}
