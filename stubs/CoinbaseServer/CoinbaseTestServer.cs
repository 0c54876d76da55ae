// Stands in for: the Coinbase Pro public market-data service (REST and WebSocket feed), for 012's vendor. A small
// server on 127.0.0.1 (free port). REST: GET /products, /currencies, /products/{id}/ticker, /products/{id}/trades
// (newest first, limit <= 100, cursors: after = older than that trade id, before = newer), /products/{id}/candles
// (start/end/granularity; [time, low, high, open, close, volume] built from the held trades, newest first, at most
// 300). Unknown products answer 404; ThrottleNextRequests makes the next requests answer 429. Feed (any path):
// "subscribe"/"unsubscribe" with channels ticker and level2 (answered with a "subscriptions" message; a level2
// subscription gets the product's book as a "snapshot"); tickers and l2updates the tests publish go to the subscribed
// sessions. Prices and sizes are sent as strings, as the service does. Mended: a ticker subscription gets the product's
// last published ticker first, as the service gives the current one (it got nothing until the next).
using System.Globalization;
using System.Text.Json.Nodes;
using ExchangeServers;

namespace CoinbaseServer;

public sealed class CoinbaseTestServer : LocalServer
{
    private const string SUBSCRIPTIONS = "subscriptions";

    private readonly object locker = new();
    private readonly List<JsonObject> products = new();
    private readonly List<JsonObject> currencies = new();
    private readonly List<(string Product, long Id, DateTime Time, double Price, double Size, string Side)> trades = new();
    private readonly Dictionary<string, (SortedDictionary<double, double> Bids, SortedDictionary<double, double> Asks)> books = new();
    private readonly Dictionary<string, string> tickers = new();
    private long nextTradeId = 1;
    private int throttled;
    private long sequence;

    public string RestUrl => HttpUrl;
    public string FeedUrl => WsUrl("/");

    /// <summary>The REST requests served so far (path and query).</summary>
    public List<string> Requests { get; } = new();

    public void AddProduct(string id, string baseCurrency, string quoteCurrency, double quoteIncrement, double baseIncrement, double baseMin, double baseMax)
    {
        lock (locker)
            products.Add(new JsonObject
            {
                ["id"] = id,
                ["display_name"] = baseCurrency + "/" + quoteCurrency,
                ["base_currency"] = baseCurrency,
                ["quote_currency"] = quoteCurrency,
                ["base_increment"] = Num(baseIncrement),
                ["quote_increment"] = Num(quoteIncrement),
                ["base_min_size"] = Num(baseMin),
                ["base_max_size"] = Num(baseMax),
                ["status"] = "online"
            });
    }

    public void AddCurrency(string id, string name, double minSize, double maxPrecision)
    {
        lock (locker)
            currencies.Add(new JsonObject { ["id"] = id, ["name"] = name, ["min_size"] = Num(minSize), ["max_precision"] = Num(maxPrecision) });
    }

    /// <summary>A held trade (its id is the next in order); side is the maker's side, as the service reports it.</summary>
    public long AddTrade(string product, DateTime time, double price, double size, string side)
    {
        lock (locker)
        {
            var id = nextTradeId++;
            trades.Add((product, id, time, price, size, side));
            return id;
        }
    }

    public void SetBookLevel(string product, string side, double price, double size)
    {
        lock (locker)
        {
            var book = Book(product);
            var levels = side == "buy" ? book.Bids : book.Asks;
            if (size == 0)
                levels.Remove(price);
            else
                levels[price] = size;
        }
    }

    public void ThrottleNextRequests(int count) => Interlocked.Exchange(ref throttled, count);

    /// <summary>Sessions subscribed to the channel for the product ("ticker" or "level2").</summary>
    public WebSocketSession[] SubscribersOf(string channel, string product)
        => Sessions.Where(s => { var subs = Subscriptions(s); lock (subs) return subs.Contains(channel + ":" + product); }).ToArray();

    /// <summary>Pushes a ticker (a trade with the day's figures and the best bid/ask) to the product's ticker subscribers.</summary>
    public int PublishTicker(string product, DateTime time, long tradeId, double price, double lastSize, string side, double bestBid, double bestAsk,
        double open24h, double high24h, double low24h, double volume24h)
    {
        var text = new JsonObject
        {
            ["type"] = "ticker",
            ["sequence"] = Interlocked.Increment(ref sequence),
            ["product_id"] = product,
            ["price"] = Num(price),
            ["open_24h"] = Num(open24h),
            ["volume_24h"] = Num(volume24h),
            ["low_24h"] = Num(low24h),
            ["high_24h"] = Num(high24h),
            ["volume_30d"] = Num(volume24h * 30),
            ["best_bid"] = Num(bestBid),
            ["best_ask"] = Num(bestAsk),
            ["side"] = side,
            ["time"] = time.ToUniversalTime().ToString("yyyy-MM-ddTHH:mm:ss.ffffffZ", CultureInfo.InvariantCulture),
            ["trade_id"] = tradeId,
            ["last_size"] = Num(lastSize)
        }.ToJsonString();
        lock (locker)
            tickers[product] = text;
        var targets = SubscribersOf("ticker", product);
        foreach (var session in targets)
            session.Send(text);
        return targets.Length;
    }

    /// <summary>Changes a level of the product's book and pushes the change to its level2 subscribers (size 0 removes it).</summary>
    public int PublishLevel2Change(string product, string side, double price, double size)
    {
        SetBookLevel(product, side, price, size);
        var text = new JsonObject
        {
            ["type"] = "l2update",
            ["product_id"] = product,
            ["changes"] = new JsonArray(new JsonArray(side, Num(price), Num(size))),
            ["time"] = DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ss.ffffffZ", CultureInfo.InvariantCulture)
        }.ToJsonString();
        var targets = SubscribersOf("level2", product);
        foreach (var session in targets)
            session.Send(text);
        return targets.Length;
    }

    protected override HttpResponseData OnHttp(HttpRequestData request)
    {
        lock (Requests)
            Requests.Add(request.Path + (string.IsNullOrEmpty(request.Query) ? string.Empty : "?" + request.Query));

        if (Interlocked.Decrement(ref throttled) >= 0)
            return new HttpResponseData(429, "{\"message\":\"Slow rate limit exceeded\"}");
        Interlocked.Exchange(ref throttled, 0);

        if (request.Method != "GET")
            return new HttpResponseData(404, "{\"message\":\"NotFound\"}");

        var parts = request.Path.Trim('/').Split('/');
        lock (locker)
        {
            switch (parts)
            {
                case ["products"]:
                    return Ok(new JsonArray(products.Select(p => (JsonNode)p.DeepClone()).ToArray()));
                case ["currencies"]:
                    return Ok(new JsonArray(currencies.Select(c => (JsonNode)c.DeepClone()).ToArray()));
                case ["products", var id, var what] when products.Any(p => (string)p["id"] == id):
                    return what switch
                    {
                        "trades" => Trades(id, request.QueryParameters),
                        "candles" => Candles(id, request.QueryParameters),
                        "ticker" => Ticker(id),
                        _ => new HttpResponseData(404, "{\"message\":\"NotFound\"}")
                    };
                default:
                    return new HttpResponseData(404, "{\"message\":\"NotFound\"}");
            }
        }
    }

    private HttpResponseData Trades(string id, IReadOnlyDictionary<string, string> query)
    {
        int limit = query.TryGetValue("limit", out var l) && int.TryParse(l, out var n) ? Math.Clamp(n, 1, 100) : 100;
        long after = query.TryGetValue("after", out var a) && long.TryParse(a, out var av) ? av : long.MaxValue;
        long before = query.TryGetValue("before", out var b) && long.TryParse(b, out var bv) ? bv : long.MinValue;

        var page = trades.Where(t => t.Product == id && t.Id < after && t.Id > before)
            .OrderByDescending(t => t.Id)
            .Take(limit)
            .Select(t => (JsonNode)new JsonObject
            {
                ["time"] = t.Time.ToUniversalTime().ToString("yyyy-MM-ddTHH:mm:ss.fffZ", CultureInfo.InvariantCulture),
                ["trade_id"] = t.Id,
                ["price"] = Num(t.Price),
                ["size"] = Num(t.Size),
                ["side"] = t.Side
            });
        return Ok(new JsonArray(page.ToArray()));
    }

    private HttpResponseData Candles(string id, IReadOnlyDictionary<string, string> query)
    {
        if (!query.TryGetValue("granularity", out var g) || !long.TryParse(g, out var granularity) || granularity <= 0
            || !query.TryGetValue("start", out var s) || !query.TryGetValue("end", out var e))
            return new HttpResponseData(400, "{\"message\":\"Invalid request\"}");

        var start = ParseTime(s);
        var end = ParseTime(e);
        if ((end - start).TotalSeconds / granularity > 300)
            return new HttpResponseData(400, "{\"message\":\"granularity too small for the requested time range\"}");

        long startSeconds = new DateTimeOffset(start).ToUnixTimeSeconds();
        long endSeconds = new DateTimeOffset(end).ToUnixTimeSeconds();
        var candles = trades.Where(t => t.Product == id)
            .Select(t => (Bucket: new DateTimeOffset(t.Time).ToUnixTimeSeconds() / granularity * granularity, Trade: t))
            .Where(x => x.Bucket >= startSeconds / granularity * granularity && x.Bucket <= endSeconds)
            .GroupBy(x => x.Bucket)
            .OrderByDescending(x => x.Key)
            .Select(x =>
            {
                var ordered = x.OrderBy(t => t.Trade.Id).Select(t => t.Trade).ToList();
                return (JsonNode)new JsonArray(x.Key, ordered.Min(t => t.Price), ordered.Max(t => t.Price), ordered[0].Price, ordered[^1].Price, ordered.Sum(t => t.Size));
            });
        return Ok(new JsonArray(candles.ToArray()));
    }

    private HttpResponseData Ticker(string id)
    {
        var last = trades.Where(t => t.Product == id).OrderByDescending(t => t.Id).FirstOrDefault();
        var book = Book(id);
        return Ok(new JsonObject
        {
            ["trade_id"] = last.Id,
            ["price"] = Num(last.Price),
            ["size"] = Num(last.Size),
            ["time"] = last.Time.ToUniversalTime().ToString("yyyy-MM-ddTHH:mm:ss.fffZ", CultureInfo.InvariantCulture),
            ["bid"] = Num(book.Bids.Count > 0 ? book.Bids.Keys.Max() : 0),
            ["ask"] = Num(book.Asks.Count > 0 ? book.Asks.Keys.Min() : 0),
            ["volume"] = Num(trades.Where(t => t.Product == id).Sum(t => t.Size))
        });
    }

    protected override void OnMessage(WebSocketSession session, string text)
    {
        var message = JsonNode.Parse(text)!.AsObject();
        var type = (string)message["type"];
        if (type != "subscribe" && type != "unsubscribe")
        {
            session.Send(new JsonObject { ["type"] = "error", ["message"] = "Failed to subscribe", ["reason"] = "unknown type" }.ToJsonString());
            return;
        }

        var subs = Subscriptions(session);
        var snapshots = new List<string>();
        foreach (var channel in message["channels"]?.AsArray() ?? new JsonArray())
        {
            var name = (string)channel["name"];
            foreach (var product in channel["product_ids"]?.AsArray() ?? new JsonArray())
            {
                var topic = name + ":" + (string)product;
                lock (subs)
                {
                    if (type == "subscribe")
                        subs.Add(topic);
                    else
                        subs.Remove(topic);
                }
                if (type == "subscribe" && name == "level2")
                    snapshots.Add(Snapshot((string)product));
                lock (locker)
                    if (type == "subscribe" && name == "ticker" && tickers.TryGetValue((string)product, out var ticker))
                        snapshots.Add(ticker);
            }
        }

        JsonArray channels;
        lock (subs)
            channels = new JsonArray(subs.GroupBy(t => t.Split(':')[0])
                .Select(g => (JsonNode)new JsonObject { ["name"] = g.Key, ["product_ids"] = new JsonArray(g.Select(t => (JsonNode)t.Split(':')[1]).ToArray()) }).ToArray());
        session.Send(new JsonObject { ["type"] = "subscriptions", ["channels"] = channels }.ToJsonString());
        foreach (var snapshot in snapshots)
            session.Send(snapshot);
    }

    private string Snapshot(string product)
    {
        lock (locker)
        {
            var book = Book(product);
            return new JsonObject
            {
                ["type"] = "snapshot",
                ["product_id"] = product,
                ["bids"] = new JsonArray(book.Bids.Reverse().Select(l => (JsonNode)new JsonArray(Num(l.Key), Num(l.Value))).ToArray()),
                ["asks"] = new JsonArray(book.Asks.Select(l => (JsonNode)new JsonArray(Num(l.Key), Num(l.Value))).ToArray())
            }.ToJsonString();
        }
    }

    private (SortedDictionary<double, double> Bids, SortedDictionary<double, double> Asks) Book(string product)
    {
        if (!books.TryGetValue(product, out var book))
            books[product] = book = (new SortedDictionary<double, double>(), new SortedDictionary<double, double>());
        return book;
    }

    private static HashSet<string> Subscriptions(WebSocketSession session)
        => (HashSet<string>)session.State.GetOrAdd(SUBSCRIPTIONS, _ => new HashSet<string>());

    private static DateTime ParseTime(string text)
        => DateTime.Parse(text, CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal | DateTimeStyles.AdjustToUniversal);

    private static string Num(double value) => value.ToString("0.########", CultureInfo.InvariantCulture);

    private static HttpResponseData Ok(JsonNode node) => new(200, node.ToJsonString());
}
