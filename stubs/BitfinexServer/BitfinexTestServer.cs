// Stands in for: the Bitfinex exchange's public API, for 057's vendor. REST: /v1/symbols_details (the pairs added),
// /v2/conf/{key} (the configs set, e.g. the currency labels and the derivative pair list), /v2/tickers,
// /v2/status/deriv (latest statuses) and /v2/status/deriv/{key}/hist, /v2/trades/{symbol}/hist and
// /v2/candles/trade:{frame}:{symbol}/hist (candles built from the held trades), each in the exchange's array form,
// newest first, filtered by start/end (ms) and cut at the limit (and at PageLimit). Errors come as
// ["error", code, text]; FailNext makes a path answer one. WebSocket /ws/2: info on connect, subscribe/unsubscribe
// to ticker, book and trades channels (answered with subscribed/unsubscribed and a channel id, or an error), then the
// channel's snapshot; Publish* sends updates to the subscribed streams (mended: a published book level now also changes the
// held book, so a later subscriber's snapshot is current; it stayed as set).
using System.Globalization;
using System.Text.Json.Nodes;
using ExchangeServers;

namespace BitfinexServer;

public sealed class BitfinexTestServer : LocalServer
{
    private const string CHANNELS = "channels";
    private static readonly Dictionary<string, long> FrameLengths = new()
    {
        ["1m"] = 60_000, ["5m"] = 300_000, ["15m"] = 900_000, ["30m"] = 1_800_000, ["1h"] = 3_600_000, ["3h"] = 10_800_000,
        ["6h"] = 21_600_000, ["12h"] = 43_200_000, ["1D"] = 86_400_000, ["1W"] = 604_800_000, ["14D"] = 1_209_600_000
    };

    private readonly object sync = new();
    private readonly List<JsonObject> pairs = new();
    private readonly Dictionary<string, JsonNode> configs = new();
    private readonly Dictionary<string, double[]> tickers = new();
    private readonly Dictionary<string, List<(long Time, double? OpenInterest, double? Mark)>> statuses = new();
    private readonly Dictionary<string, List<(long Id, long Time, double Amount, double Price)>> trades = new();
    private readonly Dictionary<string, List<(double Price, int Count, double Amount)>> books = new();
    private readonly Dictionary<string, (int Status, int Code, string Text)> failures = new();
    private long nextChannelId = 100;

    /// <summary>The most items one answer holds (the exchange's own cap), whatever the limit asked.</summary>
    public int PageLimit { get; set; } = 10000;

    public string RestUrl => HttpUrl;

    public string StreamUrl => WsUrl("/ws/2");

    /// <summary>Paths asked so far (with their query).</summary>
    public List<string> Requests { get; } = new();

    /// <summary>A pair as v1 lists it (lower case, e.g. "btcusd" or "btcf0:ustf0").</summary>
    public void AddPair(string pair, int pricePrecision, double minOrder, double maxOrder, bool margin)
    {
        lock (sync)
            pairs.Add(new JsonObject
            {
                ["pair"] = pair,
                ["price_precision"] = pricePrecision,
                ["initial_margin"] = "20.0",
                ["minimum_margin"] = "10.0",
                ["maximum_order_size"] = maxOrder.ToString(CultureInfo.InvariantCulture),
                ["minimum_order_size"] = minOrder.ToString(CultureInfo.InvariantCulture),
                ["expiration"] = "NA",
                ["margin"] = margin
            });
    }

    /// <summary>A config key's answer (e.g. "pub:map:currency:label").</summary>
    public void SetConfig(string key, JsonNode value)
    {
        lock (sync)
            configs[key] = value;
    }

    /// <summary>A symbol's ticker: bid, bid size, ask, ask size, daily change, relative change, last, volume, high, low.</summary>
    public void SetTicker(string symbol, params double[] values)
    {
        lock (sync)
            tickers[symbol] = values;
    }

    /// <summary>A derivative status at a time (ms); the latest one is the current status.</summary>
    public void AddStatus(string key, long time, double? openInterest, double? markPrice)
    {
        lock (sync)
        {
            if (!statuses.TryGetValue(key, out var list))
                statuses[key] = list = new();
            list.Add((time, openInterest, markPrice));
            list.Sort((a, b) => a.Time.CompareTo(b.Time));
        }
    }

    public void AddTrade(string symbol, long id, long time, double amount, double price)
    {
        lock (sync)
        {
            if (!trades.TryGetValue(symbol, out var list))
                trades[symbol] = list = new();
            list.Add((id, time, amount, price));
            list.Sort((a, b) => a.Time != b.Time ? a.Time.CompareTo(b.Time) : a.Id.CompareTo(b.Id));
        }
    }

    /// <summary>The book snapshot of a symbol: price, count, amount (positive bids, negative asks).</summary>
    public void SetBook(string symbol, params (double Price, int Count, double Amount)[] levels)
    {
        lock (sync)
            books[symbol] = levels.ToList();
    }

    /// <summary>The next request whose path starts with the prefix answers this error.</summary>
    public void FailNext(string pathPrefix, int status, int code, string text)
    {
        lock (sync)
            failures[pathPrefix] = (status, code, text);
    }

    /// <summary>Number of streams subscribed to the channel of the symbol.</summary>
    public int SubscribersOf(string channel, string symbol)
        => Sessions.Count(s => Channels(s).Values.Any(c => c.Channel == channel && c.Symbol == symbol));

    public int PublishTrade(string symbol, long id, long time, double amount, double price)
    {
        AddTrade(symbol, id, time, amount, price);
        return Publish("trades", symbol, chanId => new JsonArray(chanId, "te", new JsonArray(id, time, amount, price)));
    }

    public int PublishTicker(string symbol, params double[] values)
    {
        SetTicker(symbol, values);
        return Publish("ticker", symbol, chanId => new JsonArray(chanId, Numbers(values)));
    }

    /// <summary>A level update (count 0: the level removed), applied to the held book and sent to its subscribers.</summary>
    public int PublishBookLevel(string symbol, double price, int count, double amount)
    {
        lock (sync)
        {
            if (!books.TryGetValue(symbol, out var book))
                books[symbol] = book = new();
            book.RemoveAll(l => l.Price == price && l.Amount > 0 == amount > 0);
            if (count > 0)
                book.Add((price, count, amount));
        }

        return Publish("book", symbol, chanId => new JsonArray(chanId, new JsonArray(price, count, amount)));
    }

    protected override HttpResponseData OnHttp(HttpRequestData request)
    {
        var path = Uri.UnescapeDataString(request.Path);
        var q = request.QueryParameters;
        lock (sync)
        {
            Requests.Add(path + "?" + request.Query);
            var failure = failures.Keys.FirstOrDefault(path.StartsWith);
            if (failure != null)
            {
                var (status, code, text) = failures[failure];
                failures.Remove(failure);
                return new HttpResponseData(status, new JsonArray("error", code, text).ToJsonString());
            }

            if (path == "/v1/symbols_details")
                return Ok(new JsonArray(pairs.Select(p => (JsonNode)p.DeepClone()).ToArray()));

            if (path.StartsWith("/v2/conf/"))
            {
                var key = path["/v2/conf/".Length..];
                return configs.TryGetValue(key, out var config)
                    ? Ok(config.DeepClone())
                    : new HttpResponseData(500, new JsonArray("error", 10020, "conf: invalid").ToJsonString());
            }

            if (path == "/v2/tickers")
                return Ok(new JsonArray(tickers.Select(t =>
                {
                    var row = Numbers(t.Value);
                    row.Insert(0, t.Key);
                    return (JsonNode)row;
                }).ToArray()));

            if (path == "/v2/status/deriv")
                return Ok(new JsonArray(statuses.Select(s => (JsonNode)StatusRow(s.Key, s.Value[^1])).ToArray()));

            if (path.StartsWith("/v2/status/deriv/") && path.EndsWith("/hist"))
            {
                var key = path["/v2/status/deriv/".Length..^"/hist".Length];
                var rows = statuses.GetValueOrDefault(key) ?? new();
                return Ok(Page(rows, r => r.Time, q, r => StatusRow(null, r)));
            }

            if (path.StartsWith("/v2/trades/") && path.EndsWith("/hist"))
            {
                var symbol = path["/v2/trades/".Length..^"/hist".Length];
                var rows = trades.GetValueOrDefault(symbol) ?? new();
                return Ok(Page(rows, r => r.Time, q, r => new JsonArray(r.Id, r.Time, r.Amount, r.Price)));
            }

            if (path.StartsWith("/v2/candles/trade:") && path.EndsWith("/hist"))
            {
                var key = path["/v2/candles/trade:".Length..^"/hist".Length];
                var colon = key.IndexOf(':');
                var frame = key[..colon];
                var symbol = key[(colon + 1)..];
                if (!FrameLengths.TryGetValue(frame, out var length))
                    return new HttpResponseData(500, new JsonArray("error", 10020, "time frame: invalid").ToJsonString());
                var candles = (trades.GetValueOrDefault(symbol) ?? new())
                    .GroupBy(t => t.Time - t.Time % length)
                    .Select(g => (Time: g.Key, Open: g.First().Price, Close: g.Last().Price, High: g.Max(t => t.Price),
                        Low: g.Min(t => t.Price), Volume: g.Sum(t => Math.Abs(t.Amount))))
                    .ToList();
                return Ok(Page(candles, c => c.Time, q, c => new JsonArray(c.Time, c.Open, c.Close, c.High, c.Low, c.Volume)));
            }
        }

        return new HttpResponseData(404, new JsonArray("error", 10020, "not found").ToJsonString());
    }

    protected override void OnConnected(WebSocketSession session)
    {
        session.State[CHANNELS] = new Dictionary<long, (string Channel, string Symbol)>();
        session.Send(new JsonObject { ["event"] = "info", ["version"] = 2 }.ToJsonString());
    }

    protected override void OnMessage(WebSocketSession session, string text)
    {
        var message = JsonNode.Parse(text)!.AsObject();
        var channels = Channels(session);
        switch ((string)message["event"])
        {
            case "subscribe":
            {
                var channel = (string)message["channel"];
                var symbol = (string)message["symbol"];
                JsonArray snapshot;
                lock (sync)
                {
                    var known = pairs.Any(p => "t" + ((string)p["pair"]).ToUpperInvariant() == symbol);
                    if (!known || channel is not ("ticker" or "book" or "trades"))
                    {
                        session.Send(Error(10300, "Subscription failed (generic)", channel, symbol));
                        return;
                    }

                    if (channels.Values.Any(c => c.Channel == channel && c.Symbol == symbol))
                    {
                        session.Send(Error(10301, "subscribe: dup", channel, symbol));
                        return;
                    }

                    snapshot = channel switch
                    {
                        "ticker" => tickers.TryGetValue(symbol, out var t) ? Numbers(t) : null,
                        "book" => new JsonArray((books.GetValueOrDefault(symbol) ?? new())
                            .Select(l => (JsonNode)new JsonArray(l.Price, l.Count, l.Amount)).ToArray()),
                        _ => new JsonArray((trades.GetValueOrDefault(symbol) ?? new()).AsEnumerable().Reverse().Take(30)
                            .Select(r => (JsonNode)new JsonArray(r.Id, r.Time, r.Amount, r.Price)).ToArray())
                    };
                }

                var chanId = Interlocked.Increment(ref nextChannelId);
                lock (channels)
                    channels[chanId] = (channel, symbol);
                session.Send(new JsonObject
                {
                    ["event"] = "subscribed", ["channel"] = channel, ["chanId"] = chanId, ["symbol"] = symbol, ["pair"] = symbol[1..]
                }.ToJsonString());
                if (snapshot != null)
                    session.Send(new JsonArray(chanId, snapshot).ToJsonString());
                break;
            }
            case "unsubscribe":
            {
                var chanId = (long)message["chanId"];
                bool removed;
                lock (channels)
                    removed = channels.Remove(chanId);
                session.Send(removed
                    ? new JsonObject { ["event"] = "unsubscribed", ["status"] = "OK", ["chanId"] = chanId }.ToJsonString()
                    : new JsonObject { ["event"] = "error", ["msg"] = "unsubscribe: invalid", ["code"] = 10400, ["chanId"] = chanId }.ToJsonString());
                break;
            }
        }
    }

    private int Publish(string channel, string symbol, Func<long, JsonArray> message)
    {
        var sent = 0;
        foreach (var session in Sessions)
        {
            long[] ids;
            var channels = Channels(session);
            lock (channels)
                ids = channels.Where(c => c.Value.Channel == channel && c.Value.Symbol == symbol).Select(c => c.Key).ToArray();
            foreach (var id in ids)
            {
                session.Send(message(id).ToJsonString());
                sent++;
            }
        }

        return sent;
    }

    // Rows within [start, end], newest first (sort=-1) or oldest first, at most limit (and PageLimit).
    private JsonArray Page<T>(List<T> rows, Func<T, long> time, IReadOnlyDictionary<string, string> q, Func<T, JsonArray> toJson)
    {
        var start = q.TryGetValue("start", out var s) ? long.Parse(s) : long.MinValue;
        var end = q.TryGetValue("end", out var e) ? long.Parse(e) : long.MaxValue;
        var limit = Math.Min(q.TryGetValue("limit", out var l) ? int.Parse(l) : 120, PageLimit);
        var selected = rows.Where(r => time(r) >= start && time(r) <= end);
        selected = q.TryGetValue("sort", out var sort) && sort == "1" ? selected : selected.Reverse();
        return new JsonArray(selected.Take(limit).Select(r => (JsonNode)toJson(r)).ToArray());
    }

    // The exchange's status row: [KEY,] MTS, -, DERIV_PRICE, SPOT_PRICE, -, INSURANCE_FUND_BALANCE, -,
    // NEXT_FUNDING_EVT_MTS, NEXT_FUNDING_ACCRUED, NEXT_FUNDING_STEP, -, CURRENT_FUNDING, -, -, MARK_PRICE, -, -,
    // OPEN_INTEREST, -, -, -, CLAMP_MIN, CLAMP_MAX
    private static JsonArray StatusRow(string key, (long Time, double? OpenInterest, double? Mark) s)
    {
        var row = new JsonArray(s.Time, null, s.Mark, s.Mark, null, 1000.0, null, s.Time + 3_600_000, 0.0001, 12, null, 0.0002,
            null, null, s.Mark, null, null, s.OpenInterest, null, null, null, 0.001, 0.0025);
        if (key != null)
            row.Insert(0, key);
        return row;
    }

    private static JsonArray Numbers(double[] values) => new(values.Select(v => (JsonNode)v).ToArray());

    private static string Error(int code, string text, string channel, string symbol)
        => new JsonObject { ["event"] = "error", ["msg"] = text, ["code"] = code, ["channel"] = channel, ["symbol"] = symbol }.ToJsonString();

    private static HttpResponseData Ok(JsonNode body) => new(200, body.ToJsonString());

    private static Dictionary<long, (string Channel, string Symbol)> Channels(WebSocketSession session)
        => session.State.TryGetValue(CHANNELS, out var c) ? (Dictionary<long, (string Channel, string Symbol)>)c : new();
}
