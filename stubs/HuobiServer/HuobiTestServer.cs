// Stands in for: the Huobi Global exchange, for 041's vendor. Public REST: /v1/common/symbols (the spot pairs added),
// /api/v1/contract_contract_info, /linear-swap-api/v1/swap_contract_info, /swap-api/v1/swap_contract_info (the
// contracts added per market), the candle routes /market/history/kline (symbol), /linear-swap-ex/market/history/kline
// and /swap-ex/market/history/kline (contract_code): candles aggregated from the held trades per period, in a
// from/to range (seconds) or, without one, the newest "size". Answers carry "status":"ok" and "data", or
// "status":"error" with "err-code"/"err-msg". Private spot REST (/v1/account/accounts, .../{id}/balance,
// /v1/order/orders/place, /v1/order/orders/{id}/submitcancel, /v1/order/openOrders,
// /v1/order/matchresults, the orders search /v1/order/orders) needs AccessKeyId,
// SignatureMethod, SignatureVersion, Timestamp and Signature: the Base64 HMAC-SHA256 with the account's secret of
// method, host, path and the sorted query joined by SignatureSeparator. Orders are kept and worked: a limit order
// reserves its funds until cancelled; a market order takes the best bid/ask last published for its pair (a buy the ask,
// spending its amount, which is in the quote currency as the exchange reads a buy-market's; a sell the bid, selling its
// amount of the base), reducing the level, and where none was published the last trade; each fill is a match result,
// and what the level can't fill is cancelled. WebSockets /ws, /linear-swap-ws,
// /swap-ws: a ping on connect, sub/unsub of market.{symbol}.bbo and market.{symbol}.trade.detail with their replies,
// then what the tests publish. The account side (the spot private stream /ws/v2 and the derivatives' private routes)
// is in HuobiPrivateServer.cs.
using System.Globalization;
using System.Security.Cryptography;
using System.Text;
using System.Text.Json.Nodes;
using ExchangeServers;

namespace HuobiServer;

public sealed partial class HuobiTestServer : LocalServer
{
    private const string TOPICS = "topics";
    private static readonly Dictionary<string, long> PeriodSeconds = new()
    {
        ["1min"] = 60, ["5min"] = 300, ["15min"] = 900, ["30min"] = 1800, ["60min"] = 3600, ["4hour"] = 14400,
        ["1day"] = 86400, ["1week"] = 604800, ["1mon"] = 2592000
    };
    private static readonly Dictionary<string, string> ContractRoutes = new()
    {
        ["/api/v1/contract_contract_info"] = "futures",
        ["/linear-swap-api/v1/swap_contract_info"] = "linear",
        ["/swap-api/v1/swap_contract_info"] = "inverse"
    };

    private readonly object sync = new();
    private readonly string apiKey;
    private readonly string secretKey;
    private readonly List<JsonObject> spotSymbols = new();
    private readonly Dictionary<string, List<JsonObject>> contracts = new() { ["futures"] = new(), ["linear"] = new(), ["inverse"] = new() };
    private readonly Dictionary<string, List<(long Ms, double Price, double Amount)>> trades = new(StringComparer.OrdinalIgnoreCase);
    private readonly Dictionary<(string Currency, string Type), double> balances = new();
    private readonly Dictionary<long, JsonObject> orders = new();
    private readonly List<JsonObject> fills = new();
    private readonly Dictionary<string, (double[] Bid, double[] Ask)> books = new(StringComparer.OrdinalIgnoreCase);
    private long nextOrderId = 5000;

    public HuobiTestServer(string apiKey, string secretKey, long accountId = 100009)
    {
        this.apiKey = apiKey;
        this.secretKey = secretKey;
        AccountId = accountId;
    }

    public long AccountId { get; }

    /// <summary>The separator of the signed text's parts (the exchange's is a line feed).</summary>
    public string SignatureSeparator { get; set; } = "\n";

    public string RestUrl => HttpUrl;
    public string SpotStreamUrl => WsUrl("/ws");
    /// <summary>The derivatives stream host; the markets' paths follow it.</summary>
    public string DerivativesStreamUrl => WsUrl(string.Empty);

    /// <summary>Paths asked so far (with their query).</summary>
    public List<string> Requests { get; } = new();

    /// <summary>Pong answers received from the streams.</summary>
    public int Pongs;

    public void AddSpotSymbol(string symbol, string baseCurrency, string quoteCurrency, int pricePrecision, int amountPrecision, double minAmount, string state = "online")
    {
        lock (sync)
            spotSymbols.Add(new JsonObject
            {
                ["symbol"] = symbol, ["base-currency"] = baseCurrency, ["quote-currency"] = quoteCurrency,
                ["price-precision"] = pricePrecision, ["amount-precision"] = amountPrecision, ["min-order-amt"] = minAmount,
                ["max-order-amt"] = 10000, ["state"] = state
            });
    }

    /// <summary>A contract of a market ("futures", "linear", "inverse"); futures have a delivery date (yyyyMMdd) and time.</summary>
    public void AddContract(string market, string symbol, string contractCode, double contractSize, double priceTick, string deliveryDate = null, string tradePartition = null)
    {
        var item = new JsonObject
        {
            ["symbol"] = symbol, ["contract_code"] = contractCode, ["contract_size"] = contractSize, ["price_tick"] = priceTick,
            ["contract_status"] = 1
        };
        if (deliveryDate != null)
        {
            item["delivery_date"] = deliveryDate;
            // The delivery moment as the exchange sends it: Unix milliseconds as text, the date's 08:00 UTC.
            item["delivery_time"] = new DateTimeOffset(DateTime.ParseExact(deliveryDate, "yyyyMMdd", CultureInfo.InvariantCulture).AddHours(8), TimeSpan.Zero)
                .ToUnixTimeMilliseconds().ToString(CultureInfo.InvariantCulture);
        }
        if (tradePartition != null)
            item["trade_partition"] = tradePartition;
        lock (sync)
            contracts[market].Add(item);
    }

    public void AddTrade(string symbol, DateTime time, double price, double amount)
    {
        lock (sync)
        {
            if (!trades.TryGetValue(symbol, out var list))
                trades[symbol] = list = new();
            list.Add((new DateTimeOffset(time).ToUnixTimeMilliseconds(), price, amount));
        }
    }

    public void SetBalance(string currency, double available)
    {
        lock (sync)
            balances[(currency, "trade")] = available;
    }

    public double Balance(string currency, string type)
    {
        lock (sync)
            return balances.GetValueOrDefault((currency, type));
    }

    public JsonObject Order(long id)
    {
        lock (sync)
            return orders.GetValueOrDefault(id);
    }

    #region Stream

    /// <summary>Sends a best bid/ask to the streams subscribed to it (held as the pair's book); the shape is the market's. Returns how many got it.</summary>
    public int PublishBbo(string symbol, double bid, double bidSize, double ask, double askSize)
    {
        lock (sync)
            books[symbol] = (new[] { bid, bidSize }, new[] { ask, askSize });
        var topic = $"market.{symbol}.bbo";
        var ts = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds();
        bool spot;
        lock (sync)
            spot = spotSymbols.Any(s => (string)s["symbol"] == symbol);
        return Publish(topic, _ => spot
            ? new JsonObject { ["symbol"] = symbol, ["quoteTime"] = ts, ["bid"] = bid, ["bidSize"] = bidSize, ["ask"] = ask, ["askSize"] = askSize }
            : new JsonObject { ["ts"] = ts, ["bid"] = new JsonArray(bid, bidSize), ["ask"] = new JsonArray(ask, askSize) });
    }

    /// <summary>Adds a trade and sends it to the streams subscribed to the symbol's trades.</summary>
    public int PublishTrade(string symbol, double price, double amount, string direction)
    {
        var now = DateTime.UtcNow;
        AddTrade(symbol, now, price, amount);
        var ts = new DateTimeOffset(now).ToUnixTimeMilliseconds();
        var id = Interlocked.Increment(ref nextOrderId);
        return Publish($"market.{symbol}.trade.detail", _ => new JsonObject
        {
            ["id"] = id, ["ts"] = ts,
            ["data"] = new JsonArray(new JsonObject { ["id"] = id, ["tradeId"] = id, ["ts"] = ts, ["price"] = price, ["amount"] = amount, ["direction"] = direction })
        });
    }

    private int Publish(string topic, Func<WebSocketSession, JsonObject> tick)
    {
        var sent = 0;
        foreach (var session in Sessions)
        {
            if (!session.State.TryGetValue(TOPICS, out var value) || !((HashSet<string>)value).Contains(topic))
                continue;
            session.Send(new JsonObject { ["ch"] = topic, ["ts"] = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds(), ["tick"] = tick(session) }.ToJsonString());
            sent++;
        }

        return sent;
    }

    protected override void OnConnected(WebSocketSession session)
    {
        session.State[TOPICS] = new HashSet<string>();
        if (session.Path == PRIVATE_PATH)
        {
            OnPrivateConnected(session);
            return;
        }
        session.Send(new JsonObject { ["ping"] = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds() }.ToJsonString());
    }

    protected override void OnMessage(WebSocketSession session, string text)
    {
        var json = JsonNode.Parse(text) as JsonObject;
        if (json == null)
            return;
        if (session.Path == PRIVATE_PATH)
        {
            OnPrivateMessage(session, json);
            return;
        }
        if (json["pong"] != null)
        {
            Interlocked.Increment(ref Pongs);
            return;
        }

        var id = json["id"]?.ToString();
        var topics = (HashSet<string>)session.State[TOPICS];
        var subscribe = json["sub"]?.GetValue<string>();
        var unsubscribe = json["unsub"]?.GetValue<string>();
        var topic = subscribe ?? unsubscribe;
        if (topic == null)
            return;

        var parts = topic.Split('.', 3);
        bool known;
        lock (sync)
            known = parts.Length == 3 && parts[0] == "market" && (parts[2] == "bbo" || parts[2] == "trade.detail") && IsSymbol(parts[1]);
        if (!known)
        {
            session.Send(new JsonObject { ["id"] = id, ["status"] = "error", ["err-code"] = "bad-request", ["err-msg"] = $"invalid topic {topic}" }.ToJsonString());
            return;
        }

        lock (topics)
        {
            if (subscribe != null)
                topics.Add(topic);
            else
                topics.Remove(topic);
        }
        var reply = new JsonObject { ["id"] = id, ["status"] = "ok", ["ts"] = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds() };
        reply[subscribe != null ? "subbed" : "unsubbed"] = topic;
        session.Send(reply.ToJsonString());
    }

    private bool IsSymbol(string symbol) =>
        spotSymbols.Any(s => (string)s["symbol"] == symbol) || contracts.Values.Any(l => l.Any(c => (string)c["contract_code"] == symbol));

    #endregion

    #region REST

    protected override HttpResponseData OnHttp(HttpRequestData request)
    {
        lock (sync)
        {
            Requests.Add(request.Path + (string.IsNullOrEmpty(request.Query) ? string.Empty : "?" + request.Query));
            var path = request.Path;
            if (path == "/v1/common/symbols")
                return Ok(new JsonArray(spotSymbols.Select(s => (JsonNode)s.DeepClone()).ToArray()));
            if (ContractRoutes.TryGetValue(path, out var market))
                return Ok(new JsonArray(contracts[market].Select(s => (JsonNode)s.DeepClone()).ToArray()));
            if (path is "/market/history/kline" or "/linear-swap-ex/market/history/kline" or "/swap-ex/market/history/kline")
                return Klines(request.QueryParameters);
            if (path.StartsWith("/v1/"))
                return Private(request);
            if (DerivativeRoutes.FirstOrDefault(r => path.StartsWith(r.Key)) is { Key: not null } route && request.Method == "POST")
                return DerivativePrivate(request, route.Value, path[route.Key.Length..]);
            if (DerivativeMarkerRoutes.TryGetValue(Uri.UnescapeDataString(path), out var marked) && request.Method == "POST")
                return DerivativePrivate(request, marked.Market, marked.Route);
            return new HttpResponseData(404, "{\"status\":\"error\",\"err-code\":\"not-found\",\"err-msg\":\"not found\"}");
        }
    }

    private HttpResponseData Klines(IReadOnlyDictionary<string, string> query)
    {
        var symbol = query.GetValueOrDefault("symbol") ?? query.GetValueOrDefault("contract_code");
        if (symbol == null || !IsSymbol(symbol))
            return Error("invalid-parameter", "invalid symbol");
        if (!PeriodSeconds.TryGetValue(query.GetValueOrDefault("period") ?? string.Empty, out var seconds))
            return Error("invalid-parameter", "invalid period");

        var candles = trades.GetValueOrDefault(symbol, new())
            .OrderBy(t => t.Ms)
            .GroupBy(t => t.Ms / 1000 / seconds * seconds)
            .Select(g => (Id: g.Key, Open: g.First().Price, Close: g.Last().Price, Low: g.Min(t => t.Price), High: g.Max(t => t.Price),
                Amount: g.Sum(t => t.Amount), Vol: g.Sum(t => t.Amount * t.Price), Count: g.Count()))
            .ToList();
        if (query.TryGetValue("from", out var from) && query.TryGetValue("to", out var to))
            candles = candles.Where(c => c.Id >= long.Parse(from) && c.Id <= long.Parse(to)).ToList();
        else
        {
            // Without a range: the newest "size" candles, newest first, as the exchange's spot route answers.
            var size = int.Parse(query.GetValueOrDefault("size") ?? "150");
            candles = candles.AsEnumerable().Reverse().Take(size).ToList();
        }

        return Ok(new JsonArray(candles.Select(c => (JsonNode)new JsonObject
        {
            ["id"] = c.Id, ["open"] = c.Open, ["close"] = c.Close, ["low"] = c.Low, ["high"] = c.High,
            ["amount"] = c.Amount, ["vol"] = c.Vol, ["count"] = c.Count
        }).ToArray()));
    }

    private HttpResponseData Private(HttpRequestData request)
    {
        if (!IsSigned(request, out var error))
            return Error("api-signature-not-valid", error);

        var path = request.Path;
        if (path == "/v1/account/accounts" && request.Method == "GET")
            return Ok(new JsonArray(new JsonObject { ["id"] = AccountId, ["type"] = "spot", ["subtype"] = "", ["state"] = "working" }));
        if (path == $"/v1/account/accounts/{AccountId}/balance")
            return Ok(new JsonObject
            {
                ["id"] = AccountId, ["type"] = "spot", ["state"] = "working",
                ["list"] = new JsonArray(balances.Select(b => (JsonNode)new JsonObject
                {
                    ["currency"] = b.Key.Currency, ["type"] = b.Key.Type, ["balance"] = b.Value.ToString(CultureInfo.InvariantCulture)
                }).ToArray())
            });
        if (path == "/v1/order/openOrders")
            return Ok(new JsonArray(orders.Values.Where(o => (string)o["state"] is "submitted" or "partial-filled").Select(o => (JsonNode)o.DeepClone()).ToArray()));
        if (path == "/v1/order/matchresults")
        {
            var query = request.QueryParameters;
            var from = long.Parse(query.GetValueOrDefault("start-time") ?? "0");
            var to = long.Parse(query.GetValueOrDefault("end-time") ?? long.MaxValue.ToString());
            return Ok(new JsonArray(fills.Where(f => (string)f["symbol"] == query.GetValueOrDefault("symbol") && (long)f["created-at"] >= from && (long)f["created-at"] <= to)
                .Select(f => (JsonNode)f.DeepClone()).ToArray()));
        }
        if (path == "/v1/order/orders" && request.Method == "GET")
        {
            // The symbol's orders in the given states (all when none), created within start-time..end-time.
            var query = request.QueryParameters;
            var from = long.Parse(query.GetValueOrDefault("start-time") ?? "0");
            var to = long.Parse(query.GetValueOrDefault("end-time") ?? long.MaxValue.ToString());
            var states = query.GetValueOrDefault("states")?.Split(',');
            return Ok(new JsonArray(orders.Values.Where(o => (string)o["symbol"] == query.GetValueOrDefault("symbol") && (long)o["created-at"] >= from
                && (long)o["created-at"] <= to && (states == null || states.Contains((string)o["state"]))).Select(o => (JsonNode)o.DeepClone()).ToArray()));
        }
        if (path == "/v1/order/orders/place" && request.Method == "POST")
            return Place(JsonNode.Parse(request.Body) as JsonObject);
        if (path.StartsWith("/v1/order/orders/") && path.EndsWith("/submitcancel") && request.Method == "POST")
            return Cancel(path["/v1/order/orders/".Length..^"/submitcancel".Length]);
        return Error("not-found", "not found");
    }

    private bool IsSigned(HttpRequestData request, out string error)
    {
        var pairs = (request.Query ?? string.Empty).Split('&', StringSplitOptions.RemoveEmptyEntries).ToList();
        var signature = pairs.FirstOrDefault(p => p.StartsWith("Signature="));
        var parameters = request.QueryParameters;
        error = null;
        if (signature == null || parameters.GetValueOrDefault("AccessKeyId") != apiKey || parameters.GetValueOrDefault("SignatureMethod") != "HmacSHA256"
            || parameters.GetValueOrDefault("SignatureVersion") != "2" || !parameters.ContainsKey("Timestamp"))
        {
            error = "missing or wrong AccessKeyId, SignatureMethod, SignatureVersion, Timestamp or Signature";
            return false;
        }

        pairs.Remove(signature);
        var text = string.Join(SignatureSeparator, request.Method, request.Header("host"), request.Path,
            string.Join("&", pairs.OrderBy(p => p.Split('=')[0], StringComparer.Ordinal)));
        var expected = Convert.ToBase64String(HMACSHA256.HashData(Encoding.UTF8.GetBytes(secretKey), Encoding.UTF8.GetBytes(text)));
        if (Uri.UnescapeDataString(signature["Signature=".Length..]) != expected)
        {
            error = "Signature not valid";
            return false;
        }

        return true;
    }

    private HttpResponseData Place(JsonObject body)
    {
        var symbol = spotSymbols.FirstOrDefault(s => (string)s["symbol"] == (string)body?["symbol"]);
        if (symbol == null || (string)body["account-id"] != AccountId.ToString())
            return Error("invalid-parameter", "invalid symbol or account-id");
        var type = (string)body["type"];
        var amount = double.Parse((string)body["amount"], CultureInfo.InvariantCulture);
        var isBuy = type.StartsWith("buy-");
        var isLimit = type.EndsWith("-limit");
        var baseCurrency = (string)symbol["base-currency"];
        var quoteCurrency = (string)symbol["quote-currency"];
        double price;
        double[] level = null;
        if (isLimit)
            price = double.Parse((string)body["price"], CultureInfo.InvariantCulture);
        else if (books.TryGetValue((string)symbol["symbol"], out var book))
            price = (level = isBuy ? book.Ask : book.Bid)[0];
        else if (trades.TryGetValue((string)symbol["symbol"], out var list) && list.Count > 0)
            price = list.OrderBy(t => t.Ms).Last().Price;
        else
            return Error("order-market-no-price", "no last price for a market order");

        // A buy-market's amount is the quote currency to spend.
        var (currency, cost) = isBuy ? (quoteCurrency, isLimit ? amount * price : amount) : (baseCurrency, amount);
        if (balances.GetValueOrDefault((currency, "trade")) < cost)
            return Error("account-frozen-balance-insufficient-error", "trade account balance is not enough");

        var id = ++nextOrderId;
        // A market order takes what the level holds of the base it asks (all of it at the last trade), reducing the level.
        var wanted = isBuy ? amount / price : amount;
        var filled = isLimit ? 0 : Math.Min(wanted, level?[1] ?? wanted);
        if (level != null)
            level[1] -= filled;
        balances[(currency, "trade")] -= isLimit ? cost : isBuy ? filled * price : filled;
        if (isLimit)
            balances[(currency, "frozen")] = balances.GetValueOrDefault((currency, "frozen")) + cost;
        else
        {
            var (gotCurrency, got) = isBuy ? (baseCurrency, filled) : (quoteCurrency, filled * price);
            balances[(gotCurrency, "trade")] = balances.GetValueOrDefault((gotCurrency, "trade")) + got;
            if (filled > 0)
                fills.Add(new JsonObject
                {
                    ["id"] = id * 10, ["trade-id"] = id * 10 + 1, ["order-id"] = id, ["symbol"] = (string)symbol["symbol"], ["type"] = type,
                    ["price"] = price.ToString(CultureInfo.InvariantCulture), ["filled-amount"] = filled.ToString(CultureInfo.InvariantCulture),
                    ["created-at"] = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds(), ["role"] = "taker"
                });
            PushAccountUpdate(gotCurrency, "order.match");
        }
        PushAccountUpdate(currency, isLimit ? "order.place" : "order.match");

        orders[id] = new JsonObject
        {
            ["id"] = id, ["symbol"] = (string)symbol["symbol"], ["account-id"] = AccountId, ["type"] = type,
            ["amount"] = amount.ToString(CultureInfo.InvariantCulture), ["price"] = price.ToString(CultureInfo.InvariantCulture),
            ["filled-amount"] = filled.ToString(CultureInfo.InvariantCulture),
            ["created-at"] = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds(), ["state"] = isLimit ? "submitted" : filled < wanted ? "partial-filled" : "filled"
        };
        if (!isLimit && filled > 0)
            PushOrderEvent(orders[id], new JsonObject
            {
                ["eventType"] = "trade", ["tradePrice"] = price.ToString(CultureInfo.InvariantCulture), ["tradeVolume"] = filled.ToString(CultureInfo.InvariantCulture),
                ["tradeId"] = id * 10 + 1, ["tradeTime"] = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds(), ["aggressor"] = true
            });
        // What the level can't fill is cancelled.
        if (!isLimit && filled < wanted)
        {
            orders[id]["state"] = filled > 0 ? "partial-canceled" : "canceled";
            PushOrderEvent(orders[id], new JsonObject { ["eventType"] = "cancellation", ["lastActTime"] = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds() });
        }
        return Ok(JsonValue.Create(id.ToString()));
    }

    private HttpResponseData Cancel(string id)
    {
        if (!long.TryParse(id, out var orderId) || !orders.TryGetValue(orderId, out var order) || (string)order["state"] is not ("submitted" or "partial-filled"))
            return Error("order-orderstate-error", "the order state is error");
        var symbol = spotSymbols.First(s => (string)s["symbol"] == (string)order["symbol"]);
        var amount = double.Parse((string)order["amount"], CultureInfo.InvariantCulture) - double.Parse((string)order["filled-amount"], CultureInfo.InvariantCulture);
        var isBuy = ((string)order["type"]).StartsWith("buy-");
        var (currency, cost) = isBuy ? ((string)symbol["quote-currency"], amount * double.Parse((string)order["price"], CultureInfo.InvariantCulture)) : ((string)symbol["base-currency"], amount);
        balances[(currency, "frozen")] -= cost;
        balances[(currency, "trade")] = balances.GetValueOrDefault((currency, "trade")) + cost;
        PushAccountUpdate(currency, "order.cancel");
        order["state"] = "canceled";
        PushOrderEvent(order, new JsonObject { ["eventType"] = "cancellation", ["lastActTime"] = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds() });
        return Ok(JsonValue.Create(id));
    }

    private static HttpResponseData Ok(JsonNode data) =>
        new(200, new JsonObject { ["status"] = "ok", ["ts"] = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds(), ["data"] = data }.ToJsonString());

    private static HttpResponseData Error(string code, string message) =>
        new(200, new JsonObject { ["status"] = "error", ["err-code"] = code, ["err-msg"] = message, ["data"] = null }.ToJsonString());

    #endregion
}
