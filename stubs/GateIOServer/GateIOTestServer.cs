// Stands in for the Gate.io exchange: the APIv4 REST routes the 006 vendor calls (spot currency pairs, time,
// candlesticks and trades; the held futures contracts of each settle (usdt, btc) and candlesticks; signed spot and futures accounts, open and finished orders,
// placing, amending and cancelling spot and USDT-settled futures orders) and the v4 WebSocket streams (subscribe/unsubscribe of channels, "update" pushes) on 127.0.0.1.
// The last spot.order_book snapshot published for a pair is its held book, which its market orders fill against.
// Signed requests are checked as the exchange documents them: KEY, Timestamp and
// SIGN = hex(HMAC-SHA512(secret, METHOD\n/api/v4/path\nquery\nhex(SHA512(body))\ntimestamp)).
using System.Collections.Concurrent;
using System.Globalization;
using System.Security.Cryptography;
using System.Text;
using System.Text.Json.Nodes;
using ExchangeServers;

namespace GateIOServer;

public sealed partial class GateIOTestServer : LocalServer
{
    public sealed record OrderRow(string Id, string Market, string Symbol, string Side, string Type, double Price, double Amount)
    {
        public bool Open { get; set; } = true;
        public double Price { get; set; } = Price;
        public double Amount { get; set; } = Amount;
        public double Left { get; set; } = Amount;
        public string FinishAs { get; set; }
        public DateTimeOffset Created { get; } = DateTimeOffset.UtcNow;
        public DateTimeOffset Updated { get; set; } = DateTimeOffset.UtcNow;
    }

    private readonly string apiKey, secret;
    private readonly List<JsonObject> pairs = new(), spotCandles = new(), spotTrades = new();
    private readonly List<(string Settle, JsonObject Contract)> contracts = new();
    private readonly ConcurrentDictionary<string, (double Available, double Locked)> spotAccounts = new();
    private readonly ConcurrentDictionary<string, OrderRow> orders = new();
    private readonly ConcurrentDictionary<string, (List<double[]> Asks, List<double[]> Bids)> spotBooks = new();
    private readonly ConcurrentDictionary<WebSocketSession, ConcurrentDictionary<string, byte>> subscriptions = new();
    private long nextId = 1000;

    public GateIOTestServer(string apiKey, string secret)
    {
        this.apiKey = apiKey;
        this.secret = secret;
    }

    public int RejectedSignatures;
    public IReadOnlyCollection<OrderRow> Orders => orders.Values.ToList();
    public string SpotWsUrl => WsUrl("/ws/v4/");
    public string FuturesUsdtWsUrl => WsUrl("/v4/ws/usdt");

    private static string Num(double v) => v.ToString(CultureInfo.InvariantCulture);

    public void AddPair(string id, string @base, string quote, int precision, int amountPrecision, double minBase)
    {
        lock (pairs) pairs.Add(new JsonObject { ["id"] = id, ["base"] = @base, ["quote"] = quote, ["precision"] = precision, ["amount_precision"] = amountPrecision, ["min_base_amount"] = Num(minBase), ["trade_status"] = "tradable" });
    }

    /// <summary>Holds a perpetual contract of a settle currency ("usdt" or "btc").</summary>
    public void AddContract(string name, double multiplier, double priceRound, string settle = "usdt")
    {
        lock (contracts) contracts.Add((settle, new JsonObject { ["name"] = name, ["quanto_multiplier"] = Num(multiplier), ["order_price_round"] = Num(priceRound), ["order_size_min"] = 1, ["order_size_max"] = 1000000, ["in_delisting"] = false }));
    }

    public void AddSpotCandle(string pair, string interval, DateTime time, double open, double high, double low, double close, double volume)
    {
        lock (spotCandles) spotCandles.Add(new JsonObject { ["pair"] = pair, ["interval"] = interval, ["t"] = new DateTimeOffset(time).ToUnixTimeSeconds(), ["row"] = new JsonArray(new DateTimeOffset(time).ToUnixTimeSeconds().ToString(), Num(volume * close), Num(close), Num(high), Num(low), Num(open), Num(volume), "true") });
    }

    public void AddSpotTrade(string pair, DateTime time, double price, double amount, string side)
    {
        long ms = new DateTimeOffset(time).ToUnixTimeMilliseconds();
        lock (spotTrades) spotTrades.Add(new JsonObject { ["id"] = Interlocked.Increment(ref nextId).ToString(), ["currency_pair"] = pair, ["create_time_ms"] = Num(ms), ["side"] = side, ["amount"] = Num(amount), ["price"] = Num(price) });
    }

    /// <summary>Sets a spot balance; a change is pushed on spot.balances.</summary>
    public void SetSpotAccount(string currency, double available, double locked = 0)
    {
        spotAccounts[currency] = (available, locked);
        Publish("spot.balances", "", new JsonArray(new JsonObject
        {
            ["timestamp"] = DateTimeOffset.UtcNow.ToUnixTimeSeconds().ToString(), ["user"] = UserId, ["currency"] = currency, ["total"] = Num(available + locked), ["available"] = Num(available), ["freeze"] = Num(locked)
        }));
    }

    public bool IsSubscribed(string channel, string payload) => subscriptions.Any(s => s.Key.IsOpen && s.Value.ContainsKey(channel + "|" + payload));

    /// <summary>Sends an update of a channel to the sessions subscribed to it for the payload.</summary>
    public void Publish(string channel, string payload, JsonNode result)
    {
        if (channel == "spot.order_book" && result is JsonObject book)
            spotBooks[payload] = (Levels(book["asks"]).OrderBy(l => l[0]).ToList(), Levels(book["bids"]).OrderByDescending(l => l[0]).ToList());
        var text = new JsonObject { ["time"] = DateTimeOffset.UtcNow.ToUnixTimeSeconds(), ["channel"] = channel, ["event"] = "update", ["result"] = result }.ToJsonString();
        foreach (var (session, keys) in subscriptions)
            if (session.IsOpen && keys.ContainsKey(channel + "|" + payload))
                session.Send(text);
    }

    private static IEnumerable<double[]> Levels(JsonNode side)
        => side.AsArray().Select(l => new[] { double.Parse((string)l[0], CultureInfo.InvariantCulture), double.Parse((string)l[1], CultureInfo.InvariantCulture) });

    protected override void OnMessage(WebSocketSession session, string text)
    {
        var json = JsonNode.Parse(text) as JsonObject;
        string channel = (string)json?["channel"], ev = (string)json?["event"];
        string payload = json?["payload"] is JsonArray a && a.Count > 0 ? (string)a[0] : null;
        var keys = subscriptions.GetOrAdd(session, _ => new());
        if (ev == "subscribe" && PrivateChannels.Contains(channel))
        {
            SubscribePrivate(session, json, keys);
            return;
        }
        if (ev == "subscribe" && payload != null)
            keys[channel + "|" + payload] = 0;
        else if (ev == "unsubscribe" && payload != null)
            keys.TryRemove(channel + "|" + payload, out _);
        else
            return;
        session.Send(new JsonObject { ["time"] = DateTimeOffset.UtcNow.ToUnixTimeSeconds(), ["channel"] = channel, ["event"] = ev, ["result"] = new JsonObject { ["status"] = "success" } }.ToJsonString());
    }

    private static HttpResponseData Ok(JsonNode data) => new(200, data.ToJsonString());

    private static HttpResponseData Fail(int status, string label, string message) => new(status, new JsonObject { ["label"] = label, ["message"] = message }.ToJsonString());

    private bool Authorized(HttpRequestData r)
    {
        string bodyHash = Convert.ToHexString(SHA512.HashData(Encoding.UTF8.GetBytes(r.Body ?? string.Empty))).ToLowerInvariant();
        string payload = string.Join("\n", r.Method.ToUpperInvariant(), r.Path, r.Query ?? string.Empty, bodyHash, r.Header("Timestamp"));
        string sign = Convert.ToHexString(HMACSHA512.HashData(Encoding.UTF8.GetBytes(secret), Encoding.UTF8.GetBytes(payload))).ToLowerInvariant();
        bool ok = r.Header("KEY") == apiKey && r.Header("SIGN") == sign;
        if (!ok)
            Interlocked.Increment(ref RejectedSignatures);
        return ok;
    }

    private JsonObject SpotOrder(OrderRow o) => new()
    {
        ["id"] = o.Id, ["currency_pair"] = o.Symbol, ["side"] = o.Side, ["type"] = o.Type, ["price"] = Num(o.Price), ["amount"] = Num(o.Amount),
        ["left"] = Num(o.Left), ["time_in_force"] = "gtc", ["status"] = o.Open ? "open" : o.FinishAs == "filled" ? "closed" : "cancelled", ["finish_as"] = o.FinishAs ?? "open",
        ["create_time_ms"] = o.Created.ToUnixTimeMilliseconds(), ["update_time_ms"] = o.Updated.ToUnixTimeMilliseconds()
    };

    protected override HttpResponseData OnHttp(HttpRequestData r)
    {
        var q = r.QueryParameters;
        string path = r.Path.StartsWith("/api/v4") ? r.Path["/api/v4".Length..] : r.Path;
        string method = r.Method.ToUpperInvariant();
        switch (method, path)
        {
            case ("GET", "/spot/time"):
                return Ok(new JsonObject { ["server_time"] = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds() });
            case ("GET", "/spot/currency_pairs"):
                lock (pairs) return Ok(new JsonArray(pairs.Select(p => p.DeepClone()).ToArray()));
            case ("GET", "/futures/usdt/contracts"):
            case ("GET", "/futures/btc/contracts"):
            {
                string settle = path.Split('/')[2];
                lock (contracts) return Ok(new JsonArray(contracts.Where(c => c.Settle == settle).Select(c => c.Contract.DeepClone()).ToArray()));
            }
            case ("GET", "/spot/candlesticks"):
            {
                long from = long.Parse(q.GetValueOrDefault("from", "0")), to = long.Parse(q.GetValueOrDefault("to", long.MaxValue.ToString()));
                lock (spotCandles)
                    return Ok(new JsonArray(spotCandles.Where(c => (string)c["pair"] == q.GetValueOrDefault("currency_pair") && (string)c["interval"] == q.GetValueOrDefault("interval"))
                        .Where(c => (long)c["t"] >= from && (long)c["t"] <= to).Select(c => c["row"].DeepClone()).ToArray()));
            }
            case ("GET", "/spot/trades"):
            {
                long from = long.Parse(q.GetValueOrDefault("from", "0")) * 1000, to = long.Parse(q.GetValueOrDefault("to", (long.MaxValue / 1000).ToString())) * 1000;
                lock (spotTrades)
                    // The exchange sends the newest trade first.
                    return Ok(new JsonArray(spotTrades.Where(t => (string)t["currency_pair"] == q.GetValueOrDefault("currency_pair"))
                        .Where(t => { var ms = long.Parse((string)t["create_time_ms"]); return ms >= from && ms <= to; }).Reverse().Select(t => t.DeepClone()).ToArray()));
            }
        }

        if (!Authorized(r))
            return Fail(401, "INVALID_SIGNATURE", "Signature mismatch");

        switch (method, path)
        {
            case ("GET", "/spot/accounts"):
                return Ok(new JsonArray(spotAccounts.Select(a => (JsonNode)new JsonObject { ["currency"] = a.Key, ["available"] = Num(a.Value.Available), ["locked"] = Num(a.Value.Locked) }).ToArray()));
            case ("GET", "/futures/usdt/accounts"):
                return Ok(new JsonObject { ["user"] = long.Parse(UserId), ["currency"] = "USDT", ["total"] = Num(futuresAccount.Total), ["available"] = Num(futuresAccount.Available), ["unrealised_pnl"] = "0" });
            case ("GET", "/futures/usdt/orders"):
                return Ok(new JsonArray(orders.Values.Where(o => o.Open && o.Market == "futures" && q.GetValueOrDefault("status") == "open").Select(o => (JsonNode)FuturesOrder(o, null)).ToArray()));
            case ("GET", "/spot/open_orders"):
                return Ok(new JsonArray(orders.Values.Where(o => o.Open && o.Market == "spot").GroupBy(o => o.Symbol)
                    .Select(g => (JsonNode)new JsonObject { ["currency_pair"] = g.Key, ["total"] = g.Count(), ["orders"] = new JsonArray(g.Select(o => (JsonNode)SpotOrder(o)).ToArray()) }).ToArray()));
            case ("POST", "/spot/orders"):
            {
                var b = JsonNode.Parse(r.Body);
                string pair = (string)b["currency_pair"];
                bool known;
                lock (pairs) known = pairs.Any(p => (string)p["id"] == pair);
                if (!known)
                    return Fail(400, "INVALID_CURRENCY_PAIR", "Invalid currency pair " + pair);
                var o = new OrderRow(Interlocked.Increment(ref nextId).ToString(), "spot", pair, (string)b["side"], (string)b["type"],
                    b["price"] == null ? 0 : double.Parse((string)b["price"], CultureInfo.InvariantCulture), double.Parse((string)b["amount"], CultureInfo.InvariantCulture));
                // A market order fills at once against the pair's held book, else at its last trade (its fills, the finished
                // order and the new balances pushed); a limit order rests.
                JsonObject last;
                lock (spotTrades) last = spotTrades.Where(t => (string)t["currency_pair"] == pair).MaxBy(t => long.Parse((string)t["create_time_ms"]));
                if (o.Type == "market" && last == null && !spotBooks.ContainsKey(pair))
                    return Fail(400, "ORDER_POC_IMMEDIATE", "No trade to fill a market order at");
                orders[o.Id] = o;
                if (o.Type == "market")
                    FillSpotMarket(o, last == null ? 0 : double.Parse((string)last["price"], CultureInfo.InvariantCulture));
                else
                    PushOrder(o, "put", null);
                var reply = SpotOrder(o);
                reply["status"] = o.Open ? "open" : "closed";
                return new HttpResponseData(201, reply.ToJsonString());
            }
            case ("POST", "/futures/usdt/orders"):
            {
                var b = JsonNode.Parse(r.Body);
                string contract = (string)b["contract"];
                bool known;
                lock (contracts) known = contracts.Any(c => c.Settle == "usdt" && (string)c.Contract["name"] == contract);
                if (!known)
                    return Fail(400, "CONTRACT_NOT_FOUND", "Contract not found " + contract);
                // A futures size is whole contracts, negative to sell; price "0" is a market order, filled at once at the
                // contract's last trade price (its fill and position pushed).
                long size = (long)b["size"];
                double price = double.Parse((string)b["price"], CultureInfo.InvariantCulture);
                var o = new OrderRow(Interlocked.Increment(ref nextId).ToString(), "futures", contract, size < 0 ? "sell" : "buy", price == 0 ? "market" : "limit", price, Math.Abs(size));
                JsonObject last;
                lock (fills) last = fills.LastOrDefault(f => (string)f["contract"] == contract);
                if (price == 0 && last == null)
                    return Fail(400, "ORDER_POC_IMMEDIATE", "No trade to fill a market order at");
                orders[o.Id] = o;
                if (price == 0)
                    Fill(o.Id, o.Amount, double.Parse((string)last["price"], CultureInfo.InvariantCulture));
                else
                    PushOrder(o, "put", null);
                return new HttpResponseData(201, new JsonObject
                {
                    ["id"] = long.Parse(o.Id), ["contract"] = contract, ["size"] = size, ["left"] = size, ["price"] = (string)b["price"], ["tif"] = (string)b["tif"],
                    ["status"] = o.Open ? "open" : "finished", ["create_time"] = DateTimeOffset.UtcNow.ToUnixTimeSeconds()
                }.ToJsonString());
            }
        }

        if (method == "DELETE" && path.StartsWith("/futures/usdt/orders/"))
        {
            string id = path["/futures/usdt/orders/".Length..];
            if (!orders.TryGetValue(id, out var o) || !o.Open || o.Market != "futures")
                return Fail(404, "ORDER_NOT_FOUND", "Order not found");
            o.Open = false;
            PushOrder(o, "finish", "cancelled");
            return Ok(new JsonObject { ["id"] = long.Parse(o.Id), ["contract"] = o.Symbol, ["status"] = "finished", ["finish_as"] = "cancelled" });
        }

        if (method == "DELETE" && path.StartsWith("/spot/orders/"))
        {
            string id = path["/spot/orders/".Length..];
            if (!orders.TryGetValue(id, out var o) || !o.Open || o.Symbol != q.GetValueOrDefault("currency_pair"))
                return Fail(404, "ORDER_NOT_FOUND", "Order not found");
            o.Open = false;
            PushOrder(o, "finish", "cancelled");
            return Ok(SpotOrder(o));
        }

        return AccountRoute(method, path, q, r.Body) ?? Fail(404, "NOT_FOUND", method + " " + path);
    }
}
