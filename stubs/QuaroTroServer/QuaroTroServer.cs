// Stands in for: the QuavaBex exchange (REST and WebSocket API), for the 036 vendor's tests; built on
// stubs/ExchangeServers' LocalServer (127.0.0.1, free port). The exchange's routes, parameter and channel names are hidden
// strings in the part, so they are the vendor's markers ("{…}"), under RestUrl:
// REST (answers {"result":…} or {"error":…}): GET {낸} (the markets added), GET {낦}?{남}=market&{낽}=offset&{냵}=limit
// (the market's trades added, newest first, one page), GET {날}?{남}=market&{낺}=start&{낚}=end&{냸}=minutes (s; the
// candles added with that period in range, newest first). Any other request is a private one whose signing is
// checked: RBT-API-KEY must be its key and RBT-SIGNATURE "0x" + hex HMAC-SHA256 (key: the hex secret) of the SHA-256 of
// the parameters (GET: the query; else the JSON body plus method=the route and path=the verb), sorted by name as the
// vendor sorts them, "name=value" joined with '&' (GET) or nothing, followed by RBT-TS; else 401.
// Private routes: GET {ProfileEndpoint} (the one profile with its open orders and positions), POST/PUT/DELETE {OrdersEndpoint}
// (place, amend, cancel; answers [order]), GET {OrdersEndpoint} and {FillsEndpoint} (the orders and fills
// timed in range, paged), GET {BalanceOperationsEndpoint} (the operations of the type in range), DELETE {CancelAllEndpoint}; other signed GETs answer
// "ok". The profile carries its leverage per market (SetLeverage). A market order fills at once against the market's last
// published order book (from the best level on, the levels reduced), at its last price only where that side of the book is
// empty (mended: it filled at the last price although a book was published); so does a limit order whose price reaches
// levels enough for its size (mended: it rested); other limit and stop orders rest until Fill. Each change
// is pushed, as {"data":{profile fields, orders, positions, fills}}, on "{AccountChannel}{ChannelSeparator}<profile id>"
// (subscribable by a session authorised with the private token). One position per market (netted); closing part of it
// adds the gain to the balance.
// WebSocket /ws: the "{}" ping (echoed), {"id","connect":{"token"}} (accepted only with its tokens), {"id","subscribe"|
// "unsubscribe":{"channel"}} (for an authorised session; a subscribe is answered with the channel's last publication,
// its snapshot); Publish pushes {"push":{"channel","pub"}} to subscribers. Public channels: "{냇}:<market>" (trades),
// "{넁}:<market>" (order book), "{냚}:<market>" (market statistics).
using System.Globalization;
using System.Security.Cryptography;
using System.Text;
using System.Text.Json.Nodes;
using ExchangeServers;

namespace QuaroTroServer;

public class QuavaBexTestServer : LocalServer
{
    private const string AUTHORISED = "authorised";
    private const string CHANNELS = "channels";
    private readonly string token;
    private readonly string apiKey;
    private readonly string secretHex;
    private readonly string privateToken;
    private readonly object locker = new();
    private readonly List<JsonObject> markets = new();
    private readonly Dictionary<string, JsonNode> lastPublications = new();
    private readonly List<(string Market, long TimeUs, JsonObject Trade)> trades = new();
    private readonly List<(string Market, string Period, long TimeS, JsonObject Candle)> candles = new();

    public QuavaBexTestServer(string token, string apiKey = null, string secretHex = null, string privateToken = null)
    {
        this.token = token;
        this.apiKey = apiKey;
        this.secretHex = secretHex;
        this.privateToken = privateToken;
    }

    /// <summary>The REST base: the vendor appends the private routes (markers) to it as they are.</summary>
    public string RestUrl => HttpUrl + "/";
    public string StreamUrl => WsUrl("/ws");

    public void AddMarket(string id, string baseAsset, string quoteAsset, string productType, double minOrder, double minTick)
    {
        lock (locker)
            markets.Add(new JsonObject { ["id"] = id, ["base_currency"] = baseAsset, ["quote_currency"] = quoteAsset, ["product_type"] = productType, ["min_order"] = minOrder, ["min_tick"] = minTick });
    }

    public void AddTrade(string market, string id, DateTime time, double price, double size, string takerSide)
    {
        var us = new DateTimeOffset(time).ToUnixTimeMilliseconds() * 1000;
        lock (locker)
            trades.Add((market, us, new JsonObject { ["id"] = id, ["price"] = price, ["size"] = size, ["timestamp"] = us, ["taker_side"] = takerSide }));
    }

    public void AddCandle(string market, string period, DateTime time, double o, double h, double l, double c, double v)
    {
        var s = new DateTimeOffset(time).ToUnixTimeSeconds();
        lock (locker)
            candles.Add((market, period, s, new JsonObject { ["time"] = s, ["open"] = o, ["high"] = h, ["low"] = l, ["close"] = c, ["volume"] = v }));
    }

    private static HashSet<string> Channels(WebSocketSession session) =>
        (HashSet<string>)session.State.GetOrAdd(CHANNELS, _ => new HashSet<string>());

    /// <summary>Pushes a publication to every session subscribed to the channel; returns how many got it.</summary>
    public int Publish(string channel, JsonNode pub)
    {
        lock (locker)
            lastPublications[channel] = pub.DeepClone();
        var count = 0;
        foreach (var session in Sessions)
        {
            bool subscribed;
            lock (Channels(session))
                subscribed = Channels(session).Contains(channel);
            if (!subscribed)
                continue;
            session.Send(new JsonObject { ["push"] = new JsonObject { ["channel"] = channel, ["pub"] = pub.DeepClone() } }.ToJsonString());
            count++;
        }
        return count;
    }

    private static HttpResponseData Result(JsonNode result) => new(200, new JsonObject { ["result"] = result }.ToJsonString());

    private static long Long(IReadOnlyDictionary<string, string> query, string name) =>
        query.TryGetValue(name, out var v) ? long.Parse(v, CultureInfo.InvariantCulture) : 0;

    protected override HttpResponseData OnHttp(HttpRequestData request)
    {
        var route = Uri.UnescapeDataString(request.Path.TrimStart('/'));
        var query = request.QueryParameters.ToDictionary(q => Uri.UnescapeDataString(q.Key), q => q.Value);
        if (request.Method == "GET" && route is MARKETS or TRADES or CANDLES)
        {
            lock (locker)
            {
                if (route == MARKETS)
                    return Result(new JsonArray(markets.Select(m => (JsonNode)m.DeepClone()).ToArray()));
                query.TryGetValue("{남}", out var market);
                if (route == TRADES)
                    return Result(new JsonArray(trades.Where(t => t.Market == market).OrderByDescending(t => t.TimeUs)
                        .Skip((int)Long(query, "{낽}")).Take((int)Long(query, "{냵}")).Select(t => (JsonNode)t.Trade.DeepClone()).ToArray()));
                long from = Long(query, "{낺}"), to = Long(query, "{낚}");
                query.TryGetValue("{냸}", out var period);
                return Result(new JsonArray(candles.Where(c => c.Market == market && c.Period == period && c.TimeS >= from && c.TimeS <= to)
                    .OrderByDescending(c => c.TimeS).Select(c => (JsonNode)c.Candle.DeepClone()).ToArray()));
            }
        }
        if (apiKey == null || request.Header("RBT-API-KEY") != apiKey)
            return new(401, "{\"error\":\"unauthorized\"}");
        var get = request.Method == "GET";
        var p = get
            ? query
            : JsonNode.Parse(request.Body)!.AsObject().ToDictionary(e => e.Key, e => e.Value!.GetValueKind() == System.Text.Json.JsonValueKind.Number
                ? e.Value.GetValue<double>().ToString(CultureInfo.InvariantCulture) : (string)e.Value);
        var signed = new Dictionary<string, string>(p);
        if (!get)
            (signed["method"], signed["path"]) = (route, request.Method);
        // as the vendor's parameter set sorts (the default string comparer)
        var toSign = string.Join(get ? "&" : "", signed.OrderBy(e => e.Key).Select(e => e.Key + "=" + e.Value)) + request.Header("RBT-TS");
        var hash = HMACSHA256.HashData(Convert.FromHexString(secretHex), SHA256.HashData(Encoding.UTF8.GetBytes(toSign)));
        if ("0x" + Convert.ToHexString(hash).ToLowerInvariant() != request.Header("RBT-SIGNATURE"))
            return new(401, "{\"error\":\"invalid signature\"}");
        lock (locker)
        {
            switch (request.Method, route)
            {
                case ("GET", PROFILE): return Result(new JsonArray(Profile(orders.Values, positions.Values, null)));
                case ("POST", ORDERS): return Place(p);
                case ("PUT", ORDERS): return Amend(p);
                case ("DELETE", ORDERS): return Cancel(p.GetValueOrDefault(ORDER_ID));
                case ("GET", FILLS): return InRange(fills.Where(f => !p.TryGetValue(SYMBOL, out var m) || (string)f["market_id"] == m), p);
                case ("GET", ORDERS): return InRange(history, p);
                case ("GET", "{BalanceOperationsEndpoint}"): return InRange(operations.Where(o => (string)o["ops_type"] == p.GetValueOrDefault("{OperationTypesParameter}")), p);
                case ("DELETE", CANCEL_ALL):
                    foreach (var id in orders.Keys.ToArray())
                        Cancel(id);
                    return new(200, "{\"success\":true}");
                case ("GET", _): return Result("ok");
                default: return Refuse("not found");
            }
        }
    }

    private const string MARKETS = "{낸}", TRADES = "{낦}", CANDLES = "{날}";
    private const string PROFILE = "{ProfileEndpoint}", ORDERS = "{OrdersEndpoint}", FILLS = "{FillsEndpoint}", CANCEL_ALL = "{CancelAllEndpoint}";
    private const string SYMBOL = "{SymbolParameter}", ORDER_ID = "{OrderIdParameter}", PRICE = "{PriceParameter}", TRIGGER = "{TriggerPriceParameter}", SIZE = "{SizeParameter}";
    public const long ProfileId = 42;
    private readonly Dictionary<string, JsonObject> orders = new();
    private readonly Dictionary<string, JsonObject> positions = new();
    private readonly List<JsonObject> fills = new();
    private readonly List<JsonObject> history = new();
    private readonly List<JsonObject> operations = new();
    private readonly Dictionary<string, double> lastPrices = new();
    private readonly Dictionary<string, double> leverage = new();
    private double balance = 1000;
    private long sequence;

    public double Balance { get { lock (locker) return balance; } }

    /// <summary>A balance operation (deposit, withdraw, fee, funding, pnl) of the amount at the time; the balance takes it.</summary>
    public void AddOperation(string type, double amount, DateTime time)
    {
        lock (locker)
        {
            balance += amount;
            operations.Add(new JsonObject
            {
                ["id"] = "b" + ++sequence, ["ops_id2"] = "x" + sequence, ["ops_type"] = type, ["profile_id"] = ProfileId, ["status"] = "success", ["amount"] = amount,
                ["wallet"] = "main", ["timestamp"] = new DateTimeOffset(time).ToUnixTimeMilliseconds() * 1000
            });
        }
    }

    /// <summary>The price market orders of the market fill at.</summary>
    public void SetLastPrice(string market, double price) { lock (locker) lastPrices[market] = price; }

    /// <summary>The profile's leverage on the market (pushed with the profile).</summary>
    public void SetLeverage(string market, double value)
    {
        lock (locker)
        {
            leverage[market] = value;
            Publish("{AccountChannel}{ChannelSeparator}" + ProfileId, new JsonObject { ["data"] = Profile(Array.Empty<JsonObject>(), Array.Empty<JsonObject>(), null) });
        }
    }

    /// <summary>The items timed within the request's start and end (µs), one page of them.</summary>
    private static HttpResponseData InRange(IEnumerable<JsonObject> items, IReadOnlyDictionary<string, string> p)
    {
        long from = (long)(Number(p, "{StartTimeParameter}") ?? 0), to = (long)(Number(p, "{EndTimeParameter}") ?? long.MaxValue);
        int limit = (int)(Number(p, "{LimitParameter}") ?? 1000), page = (int)(Number(p, "{PageParameter}") ?? 0);
        return Result(new JsonArray(items.Where(i => (long)i["timestamp"]! >= from && (long)i["timestamp"]! <= to)
            .Skip(page * limit).Take(limit).Select(i => i.DeepClone()).ToArray()));
    }

    private static HttpResponseData Refuse(string error) => new(400, new JsonObject { ["success"] = false, ["error"] = error }.ToJsonString());

    private static long NowUs() => DateTimeOffset.UtcNow.ToUnixTimeMilliseconds() * 1000;

    private static double? Number(IReadOnlyDictionary<string, string> p, string name) => p.TryGetValue(name, out var v) ? double.Parse(v, CultureInfo.InvariantCulture) : null;

    private JsonObject Profile(IEnumerable<JsonObject> changedOrders, IEnumerable<JsonObject> changedPositions, IEnumerable<JsonObject> newFills) => new()
    {
        ["id"] = ProfileId, ["profile_type"] = "cross", ["status"] = "active", ["balance"] = balance, ["withdrawable_balance"] = balance, ["account_equity"] = balance,
        ["leverage"] = new JsonObject(leverage.Select(l => KeyValuePair.Create(l.Key, (JsonNode)l.Value))), ["orders"] = new JsonArray(changedOrders.Select(o => (JsonNode)o.DeepClone()).ToArray()),
        ["positions"] = new JsonArray(changedPositions.Select(o => (JsonNode)o.DeepClone()).ToArray()),
        ["fills"] = new JsonArray((newFills ?? Array.Empty<JsonObject>()).Select(o => (JsonNode)o.DeepClone()).ToArray())
    };

    private void Push(JsonObject order, JsonObject position = null, JsonObject fill = null) =>
        Publish("{AccountChannel}{ChannelSeparator}" + ProfileId, new JsonObject
        {
            ["data"] = Profile(new[] { order }, position == null ? Array.Empty<JsonObject>() : new[] { position }, fill == null ? null : new[] { fill })
        });

    private HttpResponseData Place(IReadOnlyDictionary<string, string> p)
    {
        var market = markets.FirstOrDefault(m => (string)m["id"] == p.GetValueOrDefault(SYMBOL));
        if (market == null)
            return Refuse("unknown market");
        var size = Number(p, SIZE) ?? 0;
        if (size < (double)market["min_order"]!)
            return Refuse("size below the minimum order");
        var type = p.GetValueOrDefault("{OrderTypeParameter}");
        var marketId = (string)market["id"];
        var buy = p.GetValueOrDefault("{SideParameter}") == "long";
        var bookPrice = type == "market" ? TakeBook(marketId, buy, size) : type == "limit" ? TakeBook(marketId, buy, size, Number(p, PRICE)) : null;
        if (type == "market" && bookPrice == null && !lastPrices.ContainsKey(marketId))
            return Refuse("no price to fill at");
        var order = new JsonObject
        {
            ["id"] = "o" + ++sequence, ["client_order_id"] = p.GetValueOrDefault("{ClientOrderIdParameter}"), ["market_id"] = marketId, ["profile_id"] = ProfileId,
            ["order_type"] = type, ["price"] = Number(p, PRICE), ["trigger_price"] = Number(p, TRIGGER), ["initial_size"] = size, ["size"] = size,
            ["total_filled_size"] = 0d, ["side"] = p.GetValueOrDefault("{SideParameter}"), ["status"] = "open",
            ["time_in_force"] = p.GetValueOrDefault("{TimeInForceParameter}"), ["timestamp"] = NowUs()
        };
        var answer = (JsonObject)order.DeepClone();
        history.Add(order);
        if (type == "market" || bookPrice != null)
            FillOrder(order, bookPrice ?? lastPrices[marketId]);
        else
        {
            orders[(string)order["id"]] = order;
            Push(order);
        }
        return Result(new JsonArray(answer));
    }

    /// <summary>The average price an order of the size takes from the market's last published book (buying the asks,
    /// selling the bids, from the best level on, each level reduced by what it gives); null where that side is empty, or,
    /// with a limit price, where the levels within it can't fill the whole size.</summary>
    private double? TakeBook(string market, bool buy, double size, double? limit = null)
    {
        if (lastPublications.GetValueOrDefault("{넁}:" + market)?["data"]?[buy ? "asks" : "bids"] is not JsonArray levels)
            return null;
        var taking = levels.OfType<JsonArray>().Where(l => (double)l[1]! > 0 && (limit == null || (buy ? (double)l[0]! <= limit : (double)l[0]! >= limit)))
            .OrderBy(l => buy ? (double)l[0]! : -(double)l[0]!).ToList();
        if (limit != null && taking.Sum(l => (double)l[1]!) < size)
            return null;
        double left = size, cost = 0;
        foreach (var level in taking)
        {
            var taken = Math.Min(left, (double)level[1]!);
            cost += taken * (double)level[0]!;
            left -= taken;
            level[1] = (double)level[1]! - taken;
            if (left == 0)
                break;
        }
        return left == size ? null : cost / (size - left);
    }

    private HttpResponseData Amend(IReadOnlyDictionary<string, string> p)
    {
        if (!orders.TryGetValue(p.GetValueOrDefault(ORDER_ID) ?? string.Empty, out var order))
            return Refuse("order not found");
        foreach (var (name, field) in new[] { (PRICE, "price"), (TRIGGER, "trigger_price"), (SIZE, "size") })
            if (Number(p, name) is double value)
                order[field] = value;
        order["updated_at"] = NowUs();
        Push(order);
        return Result(new JsonArray(order.DeepClone()));
    }

    private HttpResponseData Cancel(string id)
    {
        if (id == null || !orders.Remove(id, out var order))
            return Refuse("order not found");
        order["status"] = "canceled";
        order["updated_at"] = NowUs();
        Push(order);
        return Result(new JsonArray(order.DeepClone()));
    }

    /// <summary>Fills the resting order in full at the price; false if no such order rests.</summary>
    public bool Fill(string orderId, double price)
    {
        lock (locker)
        {
            if (!orders.Remove(orderId, out var order))
                return false;
            FillOrder(order, price);
            return true;
        }
    }

    private void FillOrder(JsonObject order, double price)
    {
        var market = (string)order["market_id"];
        var size = (double)order["size"]!;
        var sign = (string)order["side"] == "long" ? 1 : -1;
        order["status"] = "closed";
        order["total_filled_size"] = size;
        order["updated_at"] = NowUs();
        lastPrices[market] = price;
        var fill = new JsonObject
        {
            ["trade_id"] = "f" + ++sequence, ["order_id"] = order["id"]!.DeepClone(), ["market_id"] = market, ["client_order_id"] = order["client_order_id"]?.DeepClone(),
            ["profile_id"] = ProfileId, ["price"] = price, ["size"] = size, ["side"] = order["side"]!.DeepClone(), ["fee"] = 0d, ["is_maker"] = (string)order["order_type"] != "market",
            ["timestamp"] = NowUs()
        };
        fills.Add(fill);
        if (!positions.TryGetValue(market, out var position))
            position = new JsonObject { ["id"] = "p-" + market, ["market_id"] = market, ["profile_id"] = ProfileId, ["size"] = 0d, ["side"] = order["side"]!.DeepClone(), ["entry_price"] = price };
        var held = (double)position["size"]! * ((string)position["side"] == "long" ? 1 : -1);
        var entry = (double)position["entry_price"]!;
        var after = held + sign * size;
        if (held == 0 || Math.Sign(held) == sign)
            entry = (Math.Abs(held) * entry + size * price) / (Math.Abs(held) + size);
        else
        {
            var gain = Math.Min(Math.Abs(held), size) * (price - entry) * Math.Sign(held);
            balance += gain;
            operations.Add(new JsonObject { ["id"] = "b" + ++sequence, ["ops_type"] = "pnl", ["profile_id"] = ProfileId, ["status"] = "success", ["amount"] = gain, ["timestamp"] = NowUs() });
            if (Math.Sign(after) == sign)
                entry = price;
        }
        position["size"] = Math.Abs(after);
        position["entry_price"] = entry;
        if (after != 0)
            position["side"] = after > 0 ? "long" : "short";
        if (after == 0)
            positions.Remove(market);
        else
            positions[market] = position;
        Push(order, position, fill);
    }

    protected override void OnMessage(WebSocketSession session, string text)
    {
        if (text == "{}")
        {
            session.Send("{}");
            return;
        }
        var message = JsonNode.Parse(text)!.AsObject();
        var id = (long)message["id"]!;
        if (message["connect"] is JsonObject connect)
        {
            if ((string)connect["token"] is string given && (given == token || given == privateToken))
            {
                session.State[AUTHORISED] = given == privateToken;
                session.Send(new JsonObject { ["id"] = id, ["connect"] = new JsonObject { ["client"] = Guid.NewGuid().ToString(), ["version"] = "1.0", ["ping"] = 25, ["pong"] = true } }.ToJsonString());
            }
            else
                session.Send(new JsonObject { ["id"] = id, ["Error"] = "invalid token" }.ToJsonString());
            return;
        }
        var subscribe = message["subscribe"] as JsonObject;
        var unsubscribe = message["unsubscribe"] as JsonObject;
        if (subscribe == null && unsubscribe == null)
            return;
        if (!session.State.ContainsKey(AUTHORISED))
        {
            session.Send(new JsonObject { ["id"] = id, ["Error"] = "unauthorized" }.ToJsonString());
            return;
        }
        if ((string)(subscribe ?? unsubscribe)["channel"] is string channel && channel.StartsWith("{AccountChannel}") && !(bool)session.State[AUTHORISED])
        {
            session.Send(new JsonObject { ["id"] = id, ["Error"] = "private channel" }.ToJsonString());
            return;
        }
        lock (Channels(session))
        {
            if (subscribe != null)
                Channels(session).Add((string)subscribe["channel"]);
            else
                Channels(session).Remove((string)unsubscribe["channel"]);
        }
        JsonNode snapshot = null;
        if (subscribe != null)
            lock (locker)
                snapshot = lastPublications.GetValueOrDefault((string)subscribe["channel"])?.DeepClone();
        session.Send(new JsonObject { ["id"] = id, [subscribe != null ? "subscribe" : "unsubscribe"] = snapshot ?? new JsonObject() }.ToJsonString());
    }
}
