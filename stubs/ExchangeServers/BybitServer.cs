// Stands in for: the Bybit V5 exchange (REST and public WebSocket) for the 024 client's tests.
// Serves /v5/market/time, /v5/market/instruments-info (from the instruments added to it),
// /v5/market/kline (candles computed from the requested range and interval), the signed
// /v5/account/wallet-balance (the X-BAPI-SIGN header is checked against the HMAC-SHA256 of
// timestamp + api key + recv window + query with the account's secret), and the public streams
// /v5/public/{category}: subscribe/unsubscribe/ping operations and order-book pushes (a new subscriber gets the held
// book at once; mended: it got none until the next). BybitServer.Trading.cs adds the
// account: key information, fee rates, tickers, open orders, and the private and trade streams.
using System.Globalization;
using System.Text.Json.Nodes;

namespace ExchangeServers;

public partial class BybitServer : LocalServer
{
    private const string SUBSCRIPTIONS = "subscriptions";

    private readonly string apiKey;
    private readonly string secretKey;
    private readonly List<(string Category, JsonObject Instrument)> instruments = new();

    public BybitServer(string apiKey, string secretKey)
    {
        this.apiKey = apiKey;
        this.secretKey = secretKey;
    }

    public string SpotWss => WsUrl("/v5/public/spot");

    public void AddSpotInstrument(string symbol, string baseCoin, string quoteCoin, string tickSize, string status = "Trading")
    {
        lock (instruments)
        {
            instruments.Add(("spot", new JsonObject
            {
                ["symbol"] = symbol,
                ["baseCoin"] = baseCoin,
                ["quoteCoin"] = quoteCoin,
                ["status"] = status,
                ["priceFilter"] = new JsonObject { ["tickSize"] = tickSize },
                ["lotSizeFilter"] = new JsonObject { ["basePrecision"] = "0.000001", ["minOrderQty"] = "0.0001", ["maxOrderQty"] = "100" }
            }));
        }
    }

    /// <summary>A linear perpetual contract settled in its quote coin.</summary>
    public void AddLinearInstrument(string symbol, string baseCoin, string quoteCoin, string tickSize)
    {
        lock (instruments)
        {
            instruments.Add(("linear", new JsonObject
            {
                ["symbol"] = symbol,
                ["contractType"] = "LinearPerpetual",
                ["status"] = "Trading",
                ["baseCoin"] = baseCoin,
                ["quoteCoin"] = quoteCoin,
                ["settleCoin"] = quoteCoin,
                ["priceFilter"] = new JsonObject { ["tickSize"] = tickSize },
                ["lotSizeFilter"] = new JsonObject { ["qtyStep"] = "0.001", ["minOrderQty"] = "0.001", ["maxOrderQty"] = "100" },
                ["leverageFilter"] = new JsonObject { ["minLeverage"] = "1", ["maxLeverage"] = "100", ["leverageStep"] = "0.01" }
            }));
        }
    }

    /// <summary>
    /// Open streams subscribed to the topic.
    /// </summary>
    public WebSocketSession[] SubscribersOf(string topic) =>
        Sessions.Where(s => Subscriptions(s).Contains(topic)).ToArray();

    /// <summary>
    /// Holds a one-level order book (orders fill against it; a new subscriber gets it) and pushes its snapshot to every stream subscribed to orderbook.1.{symbol}.
    /// </summary>
    public int PublishOrderBook1(string symbol, double bid, double bidSize, double ask, double askSize)
    {
        var topic = "orderbook.1." + symbol;
        var text = new JsonObject
        {
            ["topic"] = topic,
            ["type"] = "snapshot",
            ["ts"] = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds(),
            ["data"] = new JsonObject
            {
                ["s"] = symbol,
                ["b"] = new JsonArray(new JsonArray(Num(bid), Num(bidSize))),
                ["a"] = new JsonArray(new JsonArray(Num(ask), Num(askSize))),
                ["u"] = 1,
                ["seq"] = 1
            }
        }.ToJsonString();
        lock (accountLock)
            books[symbol] = (bid, ask, text);

        var targets = SubscribersOf(topic);
        foreach (var session in targets)
            session.Send(text);
        return targets.Length;
    }

    protected override HttpResponseData OnHttp(HttpRequestData request)
    {
        var q = request.QueryParameters;

        switch (request.Method, request.Path)
        {
            case ("GET", "/v5/market/time"):
                var now = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds();
                return Ok(new JsonObject { ["timeSecond"] = (now / 1000).ToString(), ["timeNano"] = (now * 1_000_000).ToString() });

            case ("GET", "/v5/market/instruments-info"):
            {
                q.TryGetValue("status", out var status);
                q.TryGetValue("baseCoin", out var baseCoin);
                JsonObject[] list;
                lock (instruments)
                {
                    list = instruments
                        .Where(i => i.Category == q["category"])
                        .Where(i => string.IsNullOrEmpty(status) || (string)i.Instrument["status"] == status)
                        .Where(i => string.IsNullOrEmpty(baseCoin) || (string)i.Instrument["baseCoin"] == baseCoin)
                        .Take(int.Parse(q.GetValueOrDefault("limit", "500")))
                        .Select(i => (JsonObject)i.Instrument.DeepClone())
                        .ToArray();
                }
                return Ok(new JsonObject { ["category"] = q["category"], ["list"] = new JsonArray(list), ["nextPageCursor"] = "" });
            }

            case ("GET", "/v5/market/kline"):
                return Ok(Klines(q));

            case ("GET", "/v5/account/wallet-balance"):
            {
                if (!IsSigned(request, request.Query))
                    return Error(10004, "error sign!");

                return Ok(WalletBalance(q["accountType"]));
            }
        }

        return OnAccountHttp(request) ?? new HttpResponseData(404, "{}");
    }

    protected override void OnMessage(WebSocketSession session, string text)
    {
        var message = JsonNode.Parse(text)!.AsObject();
        var op = (string)message["op"];
        if (session.Path is PRIVATE_PATH or TRADE_PATH && OnAccountMessage(session, op, message))
            return;
        var args = message["args"]?.AsArray().Select(a => a?.ToString()).ToArray() ?? [];

        switch (op)
        {
            case "ping":
                session.Send(new JsonObject { ["success"] = true, ["ret_msg"] = "pong", ["conn_id"] = session.GetHashCode().ToString(), ["op"] = "ping" }.ToJsonString());
                break;
            case "subscribe":
            case "unsubscribe":
                lock (Subscriptions(session))
                {
                    foreach (var topic in args)
                    {
                        if (op == "subscribe")
                            Subscriptions(session).Add(topic);
                        else
                            Subscriptions(session).Remove(topic);
                    }
                }
                session.Send(new JsonObject { ["success"] = true, ["ret_msg"] = "", ["conn_id"] = session.GetHashCode().ToString(), ["op"] = op }.ToJsonString());
                lock (accountLock)
                    foreach (var topic in args.Where(t => op == "subscribe" && t.StartsWith("orderbook.1.") && books.ContainsKey(t[12..])))
                        session.Send(books[topic[12..]].Snapshot);
                break;
        }
    }

    /// <summary>
    /// Candles that start within [start, end] on the interval's grid, newest first, at most limit.
    /// Each candle's prices come from its start time: open = 100 + (start / interval) % 50,
    /// close = open + 1, high = close + 1, low = open - 1, volume = 1 + (start / interval) % 7.
    /// </summary>
    private static JsonObject Klines(IReadOnlyDictionary<string, string> q)
    {
        var interval = IntervalMs(q["interval"]);
        var start = long.Parse(q["start"]);
        var end = long.Parse(q["end"]);
        var limit = int.Parse(q.GetValueOrDefault("limit", "200"));

        var list = new JsonArray();
        for (var t = end / interval * interval; t >= start && list.Count < limit; t -= interval)
        {
            var k = t / interval;
            var open = 100 + k % 50;
            var volume = 1 + k % 7;
            list.Add(new JsonArray(t.ToString(), open.ToString(), (open + 2).ToString(), (open - 1).ToString(), (open + 1).ToString(), volume.ToString(), (volume * open).ToString()));
        }

        return new JsonObject { ["symbol"] = q["symbol"], ["category"] = q["category"], ["list"] = list };
    }

    private static long IntervalMs(string interval) => interval switch
    {
        "D" => 86_400_000L,
        "W" => 7 * 86_400_000L,
        "M" => 30 * 86_400_000L,
        _ => long.Parse(interval) * 60_000L
    };

    private bool IsSigned(HttpRequestData request, string payload)
    {
        var timestamp = request.Header("X-BAPI-TIMESTAMP");
        var recvWindow = request.Header("X-BAPI-RECV-WINDOW");
        var sign = request.Header("X-BAPI-SIGN");

        if (request.Header("X-BAPI-API-KEY") != apiKey || timestamp == null || sign == null)
            return false;

        var expected = Hmac(secretKey, timestamp + apiKey + recvWindow + payload);
        return string.Equals(expected, sign, StringComparison.OrdinalIgnoreCase);
    }

    private static HttpResponseData Ok(JsonNode result) =>
        new(200, new JsonObject { ["retCode"] = 0, ["retMsg"] = "OK", ["result"] = result, ["time"] = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds() }.ToJsonString());

    private static HttpResponseData Error(int code, string message) =>
        new(200, new JsonObject { ["retCode"] = code, ["retMsg"] = message, ["result"] = new JsonObject() }.ToJsonString());

    private static string Num(double value) => value.ToString(CultureInfo.InvariantCulture);

    private static HashSet<string> Subscriptions(WebSocketSession session) =>
        (HashSet<string>)session.State.GetOrAdd(SUBSCRIPTIONS, _ => new HashSet<string>());
}
