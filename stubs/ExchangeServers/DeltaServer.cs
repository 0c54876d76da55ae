// Stands in for: the Delta Exchange REST API and WebSocket feed, for the 047 vendor's tests. Routes are matched by
// their last segments (/products, /assets, /history/candles, /trades/{symbol}, /profile, /wallet/balances, /orders,
// /positions/margined, /fills), so any base path works. Public answers come from the products, assets and trades
// added to it (candles are aggregated from the held trades per the requested resolution). Private requests need the
// api-key, timestamp and signature headers: the signature is the HMAC-SHA256 (hex) with the account's secret of
// method + timestamp + path + ("?" + query for GET, the JSON body otherwise). Orders are kept and worked here: a
// market order, or a limit order that crosses the published quote, fills at once at the quote's best offer (a buy) or
// bid (a sell), where none was published at the symbol's last trade price (mended: a market order took the last trade
// although a quote was published, a crossing limit order rested), moves the position, books the P/L it realizes into the settling
// asset's balance and is kept as a fill (/fills lists them by time); a working limit order and an open position hold
// their margin (mended: a position held none). The stream
// answers ping, subscribe and unsubscribe (channels with symbols), and auth (the HMAC of "GET" + timestamp + "/live");
// it pushes what the tests publish (trades, quotes; a new l1 subscriber gets the held quote at once, mended: it got none
// until the next) and the account's order, position and margin (balance) changes to the signed-in streams.
using System.Globalization;
using System.Text.Json.Nodes;

namespace ExchangeServers;

public class DeltaServer : LocalServer
{
    private const string SUBSCRIPTIONS = "subscriptions";
    private const string AUTHENTICATED = "authenticated";

    private readonly string apiKey;
    private readonly string secretKey;
    private readonly object locker = new();
    private readonly List<JsonObject> products = new();
    private readonly Dictionary<long, JsonObject> assets = new();
    private readonly List<(string Symbol, long Micros, double Price, double Size, bool BuyerTaker)> trades = new();
    private readonly Dictionary<long, double> balances = new();
    private readonly Dictionary<long, JsonObject> orders = new();
    private readonly Dictionary<long, (double Size, double EntryPrice)> positions = new();
    private readonly List<(long Micros, JsonObject Fill)> fills = new();
    private readonly Dictionary<string, (double Bid, double Ask, JsonObject Message)> quotes = new();
    private long nextOrderId = 1000;

    public DeltaServer(string apiKey, string secretKey, long userId = 77)
    {
        this.apiKey = apiKey;
        this.secretKey = secretKey;
        this.UserId = userId;
    }

    public long UserId { get; }

    /// <summary>The REST base (as the exchange's, with its version prefix) and the stream address.</summary>
    public string RestUrl => HttpUrl + "/v2";
    public string StreamUrl => WsUrl("/");

    public void AddAsset(long id, string symbol, string name, int precision)
    {
        lock (locker)
            assets[id] = new JsonObject { ["id"] = id, ["symbol"] = symbol, ["name"] = name, ["precision"] = precision };
    }

    public void SetBalance(long assetId, double balance)
    {
        lock (locker)
            balances[assetId] = balance;
    }

    /// <summary>A perpetual contract of the underlying asset quoted (and settled) in the quoting asset.</summary>
    public void AddPerpetual(long id, string symbol, string description, long underlyingAssetId, long quotingAssetId, double tickSize, double contractValue)
        => AddProduct(id, symbol, description, "perpetual_futures", underlyingAssetId, quotingAssetId, tickSize, contractValue);

    public void AddSpot(long id, string symbol, string description, long underlyingAssetId, long quotingAssetId, double tickSize)
        => AddProduct(id, symbol, description, "spot", underlyingAssetId, quotingAssetId, tickSize, 1);

    private void AddProduct(long id, string symbol, string description, string contractType, long underlyingAssetId, long quotingAssetId, double tickSize, double contractValue)
    {
        lock (locker)
        {
            products.Add(new JsonObject
            {
                ["id"] = id,
                ["symbol"] = symbol,
                ["description"] = description,
                ["contract_type"] = contractType,
                ["tick_size"] = Num(tickSize),
                ["contract_value"] = Num(contractValue),
                ["state"] = "live",
                ["trading_status"] = "operational",
                ["notional_type"] = "vanilla",
                ["underlying_asset"] = assets[underlyingAssetId].DeepClone(),
                ["quoting_asset"] = assets[quotingAssetId].DeepClone(),
                ["settling_asset"] = assets[quotingAssetId].DeepClone(),
                ["product_specs"] = new JsonObject { ["min_order_size"] = Num(contractType == "spot" ? 0.001 : 1), ["max_order_size"] = Num(1000) }
            });
        }
    }

    /// <summary>Holds a trade of the symbol (its time in microseconds) and pushes it to the streams subscribed to the symbol's trades.</summary>
    public void AddTrade(string symbol, DateTime time, double price, double size, bool buyerTaker)
    {
        var micros = new DateTimeOffset(DateTime.SpecifyKind(time, DateTimeKind.Utc)).ToUnixTimeMilliseconds() * 1000;
        lock (locker)
            trades.Add((symbol, micros, price, size, buyerTaker));
        Publish("all_trades", symbol, TradeJson(symbol, micros, price, size, buyerTaker));
    }

    /// <summary>Holds the best bid and ask (orders fill against them; a new subscriber gets them) and pushes them to the
    /// streams subscribed to the symbol's l1 order book.</summary>
    public void PublishQuote(string symbol, double bid, double bidSize, double ask, double askSize)
    {
        var message = new JsonObject
        {
            ["best_bid"] = Num(bid),
            ["bid_qty"] = Num(bidSize),
            ["best_ask"] = Num(ask),
            ["ask_qty"] = Num(askSize),
            ["timestamp"] = NowMicros()
        };
        Publish("l1_orderbook", symbol, message);
        lock (locker)
            quotes[symbol] = (bid, ask, message);
    }

    /// <summary>Open streams subscribed to the channel for the symbol.</summary>
    public int SubscribersOf(string channel, string symbol)
        => Sessions.Count(s => Subscriptions(s).Contains(channel + "|" + symbol));

    public JsonObject[] Orders
    {
        get
        {
            lock (locker)
                return orders.Values.Select(o => o.DeepClone().AsObject()).ToArray();
        }
    }

    protected override HttpResponseData OnHttp(HttpRequestData request)
    {
        var path = request.Path.TrimEnd('/');
        var query = request.QueryParameters;

        if (request.Method == "GET" && path.EndsWith("/products"))
            return Ok(AllProducts(), Meta(products.Count));
        if (request.Method == "GET" && path.EndsWith("/assets"))
        {
            lock (locker)
                return Ok(new JsonArray(assets.Values.Select(a => (JsonNode)a.DeepClone()).ToArray()));
        }
        if (request.Method == "GET" && path.EndsWith("/history/candles"))
            return Ok(Candles(query));
        var tradesAt = path.LastIndexOf("/trades/", StringComparison.Ordinal);
        if (request.Method == "GET" && tradesAt >= 0)
            return Ok(RecentTrades(path[(tradesAt + "/trades/".Length)..]));

        // private routes
        var refusal = CheckSignature(request);
        if (refusal != null)
            return refusal;

        if (request.Method == "GET" && path.EndsWith("/profile"))
            return Ok(new JsonObject { ["id"] = UserId, ["account_name"] = "Main", ["email"] = "user@example.test", ["is_sub_account"] = false, ["margin_mode"] = "cross" });
        if (request.Method == "GET" && path.EndsWith("/wallet/balances"))
            return Ok(Balances());
        if (request.Method == "GET" && path.EndsWith("/positions/margined"))
            return Ok(Positions());
        if (request.Method == "GET" && path.EndsWith("/fills"))
            return Fills(query);
        if (path.EndsWith("/orders"))
        {
            return request.Method switch
            {
                "GET" => OpenOrders(),
                "POST" => PlaceOrder(JsonNode.Parse(request.Body)!.AsObject()),
                "DELETE" => CancelOrder(JsonNode.Parse(request.Body)!.AsObject()),
                _ => Error(404, "not_found")
            };
        }
        return Error(404, "not_found");
    }

    protected override void OnMessage(WebSocketSession session, string text)
    {
        var message = JsonNode.Parse(text)!.AsObject();
        switch ((string)message["type"])
        {
            case "ping":
                session.Send("{\"type\":\"pong\"}");
                break;
            case "auth":
                var payload = message["payload"]!.AsObject();
                var timestamp = Str(payload["timestamp"]);
                var valid = Str(payload["api-key"]) == apiKey && Str(payload["signature"]) == Hmac(secretKey, "GET" + timestamp + "/live");
                if (valid)
                    session.State[AUTHENTICATED] = true;
                session.Send(new JsonObject { ["type"] = valid ? "success" : "error", ["message"] = valid ? "Authenticated" : "Invalid api key or signature" }.ToJsonString());
                break;
            case "subscribe":
            case "unsubscribe":
                var subscribe = (string)message["type"] == "subscribe";
                var names = new JsonArray();
                var held = new List<string>();
                lock (Subscriptions(session))
                {
                    foreach (var channel in message["payload"]!["channels"]!.AsArray())
                    {
                        var name = (string)channel!["name"];
                        names.Add(name);
                        foreach (var symbol in channel["symbols"]!.AsArray())
                        {
                            if (subscribe)
                                Subscriptions(session).Add(name + "|" + (string)symbol);
                            else
                                Subscriptions(session).Remove(name + "|" + (string)symbol);
                            lock (locker)
                                if (subscribe && name == "l1_orderbook" && quotes.TryGetValue((string)symbol, out var quote))
                                    held.Add(quote.Message.ToJsonString());
                        }
                    }
                }
                session.Send(new JsonObject { ["type"] = "subscriptions", ["channels"] = names }.ToJsonString());
                held.ForEach(session.Send);
                break;
        }
    }

    private HttpResponseData CheckSignature(HttpRequestData request)
    {
        if (request.Header("api-key") != apiKey)
            return Error(401, "invalid_api_key");
        var timestamp = request.Header("timestamp");
        var signed = request.Method + timestamp + request.Path + (request.Method == "GET" ? (string.IsNullOrEmpty(request.Query) ? string.Empty : "?" + request.Query) : request.Body);
        if (timestamp == null || request.Header("signature") != Hmac(secretKey, signed))
            return Error(401, "Signature Mismatch");
        return null;
    }

    private JsonArray AllProducts()
    {
        lock (locker)
            return new JsonArray(products.Select(p => (JsonNode)p.DeepClone()).ToArray());
    }

    private JsonArray RecentTrades(string symbol)
    {
        lock (locker)
            return new JsonArray(trades.Where(t => t.Symbol == symbol).OrderByDescending(t => t.Micros)
                .Select(t => (JsonNode)TradeJson(t.Symbol, t.Micros, t.Price, t.Size, t.BuyerTaker)).ToArray());
    }

    /// <summary>Candles of the held trades: one per resolution step in [start, end) that holds trades, oldest first.</summary>
    private JsonArray Candles(IReadOnlyDictionary<string, string> query)
    {
        var step = ResolutionSeconds(query.GetValueOrDefault("resolution"));
        var symbol = query.GetValueOrDefault("symbol");
        var start = long.Parse(query.GetValueOrDefault("start") ?? "0", CultureInfo.InvariantCulture);
        var end = long.Parse(query.GetValueOrDefault("end") ?? "0", CultureInfo.InvariantCulture);
        lock (locker)
        {
            var candles = trades.Where(t => t.Symbol == symbol)
                .Select(t => (Time: t.Micros / 1_000_000 / step * step, t.Micros, t.Price, t.Size))
                .Where(t => t.Time >= start && t.Time < end)
                .GroupBy(t => t.Time)
                .OrderBy(g => g.Key)
                .Select(g =>
                {
                    var ordered = g.OrderBy(t => t.Micros).ToArray();
                    return (JsonNode)new JsonObject
                    {
                        ["time"] = g.Key,
                        ["open"] = ordered[0].Price,
                        ["high"] = ordered.Max(t => t.Price),
                        ["low"] = ordered.Min(t => t.Price),
                        ["close"] = ordered[^1].Price,
                        ["volume"] = ordered.Sum(t => t.Size)
                    };
                });
            return new JsonArray(candles.ToArray());
        }
    }

    private JsonArray Balances()
    {
        lock (locker)
            return new JsonArray(balances.Keys.Select(a => (JsonNode)BalanceJson(a)).ToArray());
    }

    /// <summary>The asset's balance, what its working limit orders and open positions hold and what stays available.</summary>
    private JsonObject BalanceJson(long assetId)
    {
        var balance = balances.GetValueOrDefault(assetId);
        var orderMargin = orders.Values.Where(o => (string)o["state"] == "open" && SettlingAsset(Long(o["product_id"])) == assetId)
            .Sum(o => Dbl(o["unfilled_size"]) * Dbl(o["limit_price"]) * ContractValue(Long(o["product_id"])));
        var positionMargin = positions.Where(p => SettlingAsset(p.Key) == assetId).Sum(p => Math.Abs(p.Value.Size) * p.Value.EntryPrice * ContractValue(p.Key));
        return new JsonObject
        {
            ["asset_id"] = assetId,
            ["asset_symbol"] = (string)assets[assetId]["symbol"],
            ["balance"] = Num(balance),
            ["order_margin"] = Num(orderMargin),
            ["position_margin"] = Num(positionMargin),
            ["available_balance"] = Num(balance - orderMargin - positionMargin),
            ["user_id"] = UserId
        };
    }

    /// <summary>The account's fills made in [start_time, end_time] (microseconds).</summary>
    private HttpResponseData Fills(IReadOnlyDictionary<string, string> query)
    {
        var start = long.Parse(query.GetValueOrDefault("start_time") ?? "0", CultureInfo.InvariantCulture);
        var end = long.Parse(query.GetValueOrDefault("end_time") ?? long.MaxValue.ToString(), CultureInfo.InvariantCulture);
        lock (locker)
        {
            var found = fills.Where(f => f.Micros >= start && f.Micros <= end).Select(f => f.Fill.DeepClone()).ToArray();
            return Ok(new JsonArray(found), Meta(found.Length));
        }
    }

    private JsonArray Positions()
    {
        lock (locker)
            return new JsonArray(positions.Where(p => p.Value.Size != 0).Select(p => (JsonNode)PositionJson(p.Key)).ToArray());
    }

    private HttpResponseData OpenOrders()
    {
        lock (locker)
        {
            var open = orders.Values.Where(o => (string)o["state"] is "open" or "pending").Select(o => (JsonNode)o.DeepClone()).ToArray();
            return Ok(new JsonArray(open), Meta(open.Length));
        }
    }

    private HttpResponseData PlaceOrder(JsonObject body)
    {
        JsonObject order;
        JsonObject position = null;
        JsonObject margin;
        lock (locker)
        {
            var productId = Long(body["product_id"]);
            var product = products.FirstOrDefault(p => (long)p["id"]! == productId);
            if (product == null)
                return Error(400, "invalid_product");
            var size = Dbl(body["size"]);
            var side = Str(body["side"]);
            var type = Str(body["order_type"]);
            if (size <= 0 || side is not ("buy" or "sell") || type is not ("limit_order" or "market_order"))
                return Error(400, "invalid_order");
            if (type == "limit_order" && body["limit_price"] == null)
                return Error(400, "limit_price_required");

            var symbol = (string)product["symbol"];
            var now = DateTime.UtcNow;
            order = new JsonObject
            {
                ["id"] = nextOrderId++,
                ["user_id"] = UserId,
                ["product_id"] = productId,
                ["product_symbol"] = symbol,
                ["size"] = size,
                ["unfilled_size"] = size,
                ["side"] = side,
                ["order_type"] = type,
                ["limit_price"] = body["limit_price"] == null ? null : Num(Dbl(body["limit_price"])),
                ["stop_price"] = body["stop_price"] == null ? null : Num(Dbl(body["stop_price"])),
                ["stop_order_type"] = Str(body["stop_order_type"]),
                ["time_in_force"] = Str(body["time_in_force"]) ?? "gtc",
                ["client_order_id"] = Str(body["client_order_id"]),
                ["reduce_only"] = Str(body["reduce_only"]) == "true",
                ["state"] = "open",
                ["created_at"] = now.ToString("O", CultureInfo.InvariantCulture)
            };

            var quoted = quotes.TryGetValue(symbol, out var quote);
            var best = side == "buy" ? quote.Ask : quote.Bid;
            var crosses = type == "limit_order" && quoted && (side == "buy" ? Dbl(body["limit_price"]) >= best : Dbl(body["limit_price"]) <= best);
            if ((type == "market_order" || crosses) && body["stop_order_type"] == null)
            {
                // a market order (or a limit order crossing the quote) fills at once at the quote's best price, else at the symbol's last trade price
                var last = quoted ? best : trades.Where(t => t.Symbol == symbol).OrderBy(t => t.Micros).Select(t => (double?)t.Price).LastOrDefault();
                if (last == null)
                    return Error(400, "no_liquidity");
                order["unfilled_size"] = 0.0;
                order["average_fill_price"] = Num(last.Value);
                order["state"] = "closed";
                var signed = side == "buy" ? size : -size;
                var (oldSize, oldPrice) = positions.GetValueOrDefault(productId);
                var newSize = oldSize + signed;
                var newPrice = newSize == 0 ? 0 : Math.Sign(oldSize) == Math.Sign(signed) || oldSize == 0
                    ? (oldSize * oldPrice + signed * last.Value) / newSize
                    : Math.Sign(newSize) == Math.Sign(oldSize) ? oldPrice : last.Value;
                positions[productId] = (newSize, newPrice);
                position = PositionJson(productId);

                // the part of the old position it closes realizes its P/L in the settling asset
                var closed = Math.Sign(oldSize) == -Math.Sign(signed) ? Math.Min(Math.Abs(oldSize), size) * Math.Sign(oldSize) : 0;
                balances[SettlingAsset(productId)] = balances.GetValueOrDefault(SettlingAsset(productId)) + closed * (last.Value - oldPrice) * ContractValue(productId);
                fills.Add((new DateTimeOffset(now).ToUnixTimeMilliseconds() * 1000, new JsonObject
                {
                    ["id"] = (fills.Count + 1).ToString(CultureInfo.InvariantCulture),
                    ["order_id"] = order["id"]!.DeepClone(),
                    ["product_id"] = productId,
                    ["product_symbol"] = symbol,
                    ["side"] = side,
                    ["size"] = size,
                    ["price"] = Num(last.Value),
                    ["commission"] = Num(0),
                    ["settling_asset_id"] = SettlingAsset(productId),
                    ["created_at"] = order["created_at"]!.DeepClone()
                }));
            }
            orders[Long(order["id"])] = order;
            order = order.DeepClone().AsObject();
            margin = BalanceJson(SettlingAsset(productId));
        }

        PushPrivate("orders", order, "create");
        if (position != null)
            PushPrivate("positions", position, "update");
        PushPrivate("margins", margin, "update");
        return Ok(order);
    }

    private HttpResponseData CancelOrder(JsonObject body)
    {
        JsonObject order;
        JsonObject margin;
        lock (locker)
        {
            if (!orders.TryGetValue(Long(body["id"]), out order) || Long(order["product_id"]) != Long(body["product_id"]))
                return Error(404, "open_order_not_found");
            if ((string)order["state"] != "open")
                return Error(400, "order_not_open");
            order["state"] = "cancelled";
            order = order.DeepClone().AsObject();
            margin = BalanceJson(SettlingAsset(Long(order["product_id"])));
        }
        PushPrivate("orders", order, "update");
        PushPrivate("margins", margin, "update");
        return Ok(order);
    }

    private JsonObject PositionJson(long productId)
    {
        var (size, price) = positions.GetValueOrDefault(productId);
        return new JsonObject
        {
            ["user_id"] = UserId,
            ["product_id"] = productId,
            ["product_symbol"] = (string)products.First(p => (long)p["id"]! == productId)["symbol"],
            ["size"] = size,
            ["entry_price"] = Num(price),
            ["margin"] = Num(0)
        };
    }

    private void Publish(string channel, string symbol, JsonObject message)
    {
        message["type"] = channel;
        message["symbol"] = symbol;
        var text = message.ToJsonString();
        foreach (var session in Sessions.Where(s => Subscriptions(s).Contains(channel + "|" + symbol)))
            session.Send(text);
    }

    private void PushPrivate(string channel, JsonObject message, string action)
    {
        message["type"] = channel;
        message["action"] = action;
        var text = message.ToJsonString();
        foreach (var session in Sessions.Where(s => s.State.ContainsKey(AUTHENTICATED) && Subscriptions(s).Contains(channel + "|all")))
            session.Send(text);
    }

    private long SettlingAsset(long productId)
        => (long)products.First(p => (long)p["id"]! == productId)["settling_asset"]!["id"]!;

    private double ContractValue(long productId)
        => Dbl(products.First(p => (long)p["id"]! == productId)["contract_value"]);

    private static JsonObject TradeJson(string symbol, long micros, double price, double size, bool buyerTaker) => new()
    {
        ["symbol"] = symbol,
        ["price"] = Num(price),
        ["size"] = size,
        ["buyer_role"] = buyerTaker ? "taker" : "maker",
        ["seller_role"] = buyerTaker ? "maker" : "taker",
        ["timestamp"] = micros
    };

    private static long ResolutionSeconds(string resolution) => resolution switch
    {
        "1m" => 60, "3m" => 180, "5m" => 300, "15m" => 900, "30m" => 1800,
        "1h" => 3600, "2h" => 7200, "4h" => 14400, "6h" => 21600, "1d" => 86400, "1w" => 604800,
        _ => throw new ArgumentException("unknown resolution " + resolution)
    };

    private static JsonObject Meta(int total) => new() { ["after"] = null, ["before"] = null, ["total_count"] = total };

    private static HttpResponseData Ok(JsonNode result, JsonObject meta = null)
    {
        var body = new JsonObject { ["success"] = true, ["result"] = result };
        if (meta != null)
            body["meta"] = meta;
        return new HttpResponseData(200, body.ToJsonString());
    }

    private static HttpResponseData Error(int status, string code)
        => new(status, new JsonObject { ["success"] = false, ["error"] = new JsonObject { ["code"] = code } }.ToJsonString());

    private static long NowMicros() => DateTimeOffset.UtcNow.ToUnixTimeMilliseconds() * 1000;

    private static string Str(JsonNode node) => node?.ToString();

    private static double Dbl(JsonNode node) => node == null ? 0 : double.Parse(node.ToString(), CultureInfo.InvariantCulture);

    private static long Long(JsonNode node) => node == null ? 0 : long.Parse(node.ToString(), CultureInfo.InvariantCulture);

    private static string Num(double value) => value.ToString(CultureInfo.InvariantCulture);

    private static HashSet<string> Subscriptions(WebSocketSession session) =>
        (HashSet<string>)session.State.GetOrAdd(SUBSCRIPTIONS, _ => new HashSet<string>());
}
