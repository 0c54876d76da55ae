// Stands in for: the market-data and news service 004_PolygonVendor calls (its REST routes and its stream), on
// 127.0.0.1 and a free port. The vendor's REST paths, query keys and stream actions are hidden strings of the part,
// which this build leaves as markers (e.g. "{TickersPath}"); the client sends those markers as they are, so this server
// routes on the marker names the client puts in the path and reads the marker keys of the query. Replies carry the
// service's JSON fields (the part's data contracts name them). Every call needs the bearer token (the API key).
using System.Collections.Concurrent;
using System.Net;
using System.Text.RegularExpressions;
using ExchangeServers;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace PolygonServer;

public sealed record PolygonTicker(string Ticker, string Name, string Market, string Type, string PrimaryExchange);

public sealed record PolygonBar(string Ticker, DateTime Time, double Open, double High, double Low, double Close, double Volume, int Trades);

public sealed record StockTradeRow(string Ticker, long SipTimeNs, double Price, int Size, int[] Conditions);

public sealed record PolygonArticle(string Id, string Title, DateTime PublishedUtc, string Url, string Description, string[] Tickers);

public sealed class PolygonServer : LocalServer
{
    private static readonly Regex Token = new(@"\{[^{}]+\}|[^{}]+");

    private readonly string apiKey;
    private readonly string subscribeAction;
    private readonly string unsubscribeAction;
    private readonly List<PolygonTicker> tickers = new();
    private readonly List<PolygonBar> bars = new();
    private readonly List<StockTradeRow> trades = new();
    private readonly List<PolygonArticle> articles = new();

    /// <param name="apiKey">The key every request and stream must present.</param>
    /// <param name="subscribeAction">The stream's subscribe action as the client sends it.</param>
    /// <param name="unsubscribeAction">The stream's unsubscribe action as the client sends it.</param>
    public PolygonServer(string apiKey, string subscribeAction, string unsubscribeAction)
    {
        this.apiKey = apiKey;
        this.subscribeAction = subscribeAction;
        this.unsubscribeAction = unsubscribeAction;
    }

    /// <summary>Every text frame the stream clients sent, in order.</summary>
    public ConcurrentQueue<string> ReceivedFrames { get; } = new();

    /// <summary>REST requests served (path as received).</summary>
    public ConcurrentQueue<string> Requests { get; } = new();

    public void AddTicker(PolygonTicker ticker) { lock (tickers) tickers.Add(ticker); }
    public void AddBar(PolygonBar bar) { lock (bars) bars.Add(bar); }
    public void AddStockTrade(StockTradeRow trade) { lock (trades) trades.Add(trade); }
    public void AddArticle(PolygonArticle article) { lock (articles) articles.Add(article); }

    /// <summary>Sends a frame (a JSON array of events) to every authorised session subscribed to the channel.</summary>
    public int Publish(string channel, string frame)
    {
        var sent = 0;
        foreach (var session in Sessions)
        {
            if (session.State.ContainsKey("auth") && session.State.TryGetValue("subscriptions", out var subs) && ((ConcurrentDictionary<string, byte>)subs).ContainsKey(channel))
            {
                session.Send(frame);
                sent++;
            }
        }
        return sent;
    }

    public int SubscribersOf(string channel) => Sessions.Count(s => s.State.TryGetValue("subscriptions", out var subs) && ((ConcurrentDictionary<string, byte>)subs).ContainsKey(channel));

    protected override void OnConnected(WebSocketSession session)
        => session.State["subscriptions"] = new ConcurrentDictionary<string, byte>();

    protected override void OnMessage(WebSocketSession session, string text)
    {
        ReceivedFrames.Enqueue(text);
        var frame = JObject.Parse(text);
        var action = (string)frame["action"];
        var parameters = (string)frame["params"] ?? string.Empty;
        var subscriptions = (ConcurrentDictionary<string, byte>)session.State["subscriptions"];
        if (parameters == apiKey)
            session.State["auth"] = true;
        else if (action == subscribeAction)
            foreach (var channel in parameters.Split(',', StringSplitOptions.RemoveEmptyEntries))
                subscriptions[channel] = 0;
        else if (action == unsubscribeAction)
            foreach (var channel in parameters.Split(',', StringSplitOptions.RemoveEmptyEntries))
                subscriptions.TryRemove(channel, out _);
    }

    protected override HttpResponseData OnHttp(HttpRequestData request)
    {
        Requests.Enqueue(request.Path);
        if (request.Header("Authorization") != "Bearer " + apiKey)
            return new HttpResponseData(401, "{\"status\":\"ERROR\",\"error\":\"Unknown API Key\"}");

        var tokens = Token.Matches(WebUtility.UrlDecode(request.Path.TrimStart('/'))).Select(m => m.Value).ToArray();
        var query = (request.Query ?? string.Empty).Split('&', StringSplitOptions.RemoveEmptyEntries)
            .Select(p => p.Split('=', 2))
            .ToDictionary(p => WebUtility.UrlDecode(p[0]), p => p.Length > 1 ? WebUtility.UrlDecode(p[1]) : string.Empty);
        if (tokens.Length == 0)
            return new HttpResponseData(404, "{}");

        return tokens[0] switch
        {
            "{TickersPath}" => Tickers(request, query),
            "{AggregatesPath}" => Aggregates(tokens),
            "{StockTradesPath}" => StockTrades(tokens, query),
            "{NewsPath}" => News(request, query),
            _ => new HttpResponseData(404, "{\"status\":\"NOT_FOUND\"}")
        };
    }

    private static int Int(Dictionary<string, string> query, string key, int otherwise)
        => query.TryGetValue(key, out var text) && int.TryParse(text, out var value) ? value : otherwise;

    private string NextUrl(HttpRequestData request, Dictionary<string, string> query, int cursor)
    {
        var rest = query.Where(kv => kv.Key != "cursor").Select(kv => WebUtility.UrlEncode(kv.Key) + "=" + WebUtility.UrlEncode(kv.Value));
        return $"{HttpUrl}{request.Path}?{string.Join("&", rest.Append("cursor=" + cursor))}";
    }

    // Tickers whose symbol starts with, or whose name contains, the searched text; pages of "limit", continued by next_url.
    private HttpResponseData Tickers(HttpRequestData request, Dictionary<string, string> query)
    {
        var search = query.GetValueOrDefault("{TickerKey}") ?? string.Empty;
        var limit = Math.Max(1, Int(query, "{LimitKey}", 100));
        var cursor = Int(query, "cursor", 0);
        PolygonTicker[] found;
        lock (tickers)
            found = tickers.Where(t => t.Ticker.StartsWith(search, StringComparison.OrdinalIgnoreCase) || t.Name.Contains(search, StringComparison.OrdinalIgnoreCase))
                .OrderBy(t => t.Ticker, StringComparer.Ordinal).ToArray();
        var page = found.Skip(cursor).Take(limit).ToArray();
        var reply = new JObject
        {
            ["status"] = "OK",
            ["count"] = page.Length,
            ["request_id"] = Guid.NewGuid().ToString("N"),
            ["results"] = new JArray(page.Select(t => new JObject
            {
                ["ticker"] = t.Ticker, ["name"] = t.Name, ["market"] = t.Market, ["type"] = t.Type,
                ["primary_exchange"] = t.PrimaryExchange, ["active"] = true, ["currency_name"] = "usd", ["locale"] = "us"
            }))
        };
        if (cursor + page.Length < found.Length)
            reply["next_url"] = NextUrl(request, query, cursor + page.Length);
        return new HttpResponseData(200, reply.ToString(Formatting.None));
    }

    // {AggregatesPath}ticker{RangeSegment}multiplier/timespan/from/to: the stored minute bars in [from, to] (Unix ms),
    // merged into bars of multiplier x timespan.
    private HttpResponseData Aggregates(string[] tokens)
    {
        var values = tokens.Where(t => !t.StartsWith('{')).ToArray();
        if (values.Length < 5)
            return new HttpResponseData(400, "{\"status\":\"ERROR\"}");
        var (ticker, multiplier, timespan) = (values[0], int.Parse(values[1]), values[2]);
        var from = DateTimeOffset.FromUnixTimeMilliseconds(long.Parse(values[3])).UtcDateTime;
        var to = DateTimeOffset.FromUnixTimeMilliseconds(long.Parse(values[4])).UtcDateTime;
        var unit = timespan switch
        {
            "second" => TimeSpan.FromSeconds(1), "minute" => TimeSpan.FromMinutes(1), "hour" => TimeSpan.FromHours(1),
            "day" => TimeSpan.FromDays(1), "week" => TimeSpan.FromDays(7), _ => TimeSpan.Zero
        };
        if (unit == TimeSpan.Zero || multiplier <= 0)
            return new HttpResponseData(400, "{\"status\":\"ERROR\",\"error\":\"timespan\"}");
        var length = unit.Ticks * multiplier;
        PolygonBar[] rows;
        lock (bars)
            rows = bars.Where(b => b.Ticker == ticker && b.Time >= from && b.Time <= to).OrderBy(b => b.Time).ToArray();
        var results = rows.GroupBy(b => b.Time.Ticks / length).Select(g => new JObject
        {
            ["t"] = new DateTimeOffset(new DateTime(g.Key * length, DateTimeKind.Utc)).ToUnixTimeMilliseconds(),
            ["o"] = g.First().Open, ["h"] = g.Max(b => b.High), ["l"] = g.Min(b => b.Low), ["c"] = g.Last().Close,
            ["v"] = g.Sum(b => b.Volume), ["n"] = g.Sum(b => b.Trades)
        }).ToArray();
        var reply = new JObject
        {
            ["ticker"] = ticker, ["status"] = "OK", ["adjusted"] = true,
            ["queryCount"] = rows.Length, ["resultsCount"] = results.Length, ["results"] = new JArray(results)
        };
        return new HttpResponseData(200, reply.ToString(Formatting.None));
    }

    // {StockTradesPath}ticker/date/timestamp: the ticker's trades at or after the nanosecond timestamp, up to "limit".
    private HttpResponseData StockTrades(string[] tokens, Dictionary<string, string> query)
    {
        var values = tokens.Where(t => !t.StartsWith('{')).ToArray();
        var ticker = values[0];
        var timestamp = values.Length > 1 ? long.Parse(values[^1]) : 0;
        var limit = Math.Max(1, Int(query, "{LimitKey}", 10000));
        StockTradeRow[] rows;
        lock (trades)
            rows = trades.Where(t => t.Ticker == ticker && t.SipTimeNs >= timestamp).OrderBy(t => t.SipTimeNs).Take(limit).ToArray();
        var reply = new JObject
        {
            ["ticker"] = ticker, ["success"] = true, ["results_count"] = rows.Length, ["db_latency"] = 1,
            ["results"] = new JArray(rows.Select(t => new JObject
            {
                ["t"] = t.SipTimeNs, ["y"] = t.SipTimeNs, ["p"] = t.Price, ["s"] = t.Size, ["x"] = 4, ["z"] = 3,
                ["c"] = t.Conditions == null ? null : new JArray(t.Conditions)
            }))
        };
        return new HttpResponseData(200, reply.ToString(Formatting.None));
    }

    // The articles, newest first, in pages of "limit", continued by next_url.
    private HttpResponseData News(HttpRequestData request, Dictionary<string, string> query)
    {
        var limit = Math.Max(1, Int(query, "{LimitKey}", 10));
        var cursor = Int(query, "cursor", 0);
        PolygonArticle[] all;
        lock (articles)
            all = articles.OrderByDescending(a => a.PublishedUtc).ToArray();
        var page = all.Skip(cursor).Take(limit).ToArray();
        var reply = new JObject
        {
            ["status"] = "OK", ["count"] = page.Length, ["request_id"] = Guid.NewGuid().ToString("N"),
            ["results"] = new JArray(page.Select(a => new JObject
            {
                ["id"] = a.Id, ["title"] = a.Title, ["published_utc"] = a.PublishedUtc.ToString("yyyy-MM-ddTHH:mm:ssZ"),
                ["article_url"] = a.Url, ["description"] = a.Description, ["tickers"] = new JArray(a.Tickers),
                ["publisher"] = new JObject { ["name"] = "Local wire" }
            }))
        };
        if (cursor + page.Length < all.Length)
            reply["next_url"] = NextUrl(request, query, cursor + page.Length);
        return new HttpResponseData(200, reply.ToString(Formatting.None));
    }
}
