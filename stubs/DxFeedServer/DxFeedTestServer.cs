// Stands in for the dxFeed services 070_DxFeedVendor calls, on 127.0.0.1 (free ports):
//  - HTTP (HttpListener): POST /api/v1/token (login and password in, token and active subscriptions out),
//    GET /ipf (instrument profiles filtered by TYPE, PRODUCT, SYMBOL, UNDERLYING, currentFutures, text),
//    POST /schedule-view/per-calendar-day (per-day sessions of the asked schedules), GET /candledata (the held candles
//    or trades of one symbol in a range, tab-separated and gzip-compressed, bearer token required),
//    the equity screener (bearer token): GET /scan/equity/api/config (its instrument category and datapoints),
//    POST /scan/equity/api/scanner/snapshot (the held instruments its symbol/type selectors and filters pass, with
//    the asked datapoints' values);
//  - the feed (TCP, stubs/DxFeed's line protocol): "AUTH\t<token>" (one the token endpoint issued or one it was given,
//    AddToken) -> "AUTH\tOK"/"AUTH\tFAIL", SUB/UNSUB of an event type
//    and symbol by one subscription id (a connection takes a symbol's events while any of its subscriptions holds it),
//    SNAPSHOT of a candle symbol's held candles; Publish* sends records to the subscribed connections.
using System.Collections.Concurrent;
using System.Globalization;
using System.IO.Compression;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Text.Json;
using System.Text.Json.Nodes;

namespace DxFeedServer;

public sealed class DxFeedTestServer : IDisposable
{
    public sealed record Candle(string Symbol, DateTime Time, double Open, double High, double Low, double Close, double Volume, long Count);
    public sealed record Trade(string Symbol, DateTime Time, double Price, double Size, string Side);

    private readonly HttpListener http = new();
    private readonly TcpListener feed;
    private readonly CancellationTokenSource stop = new();
    private readonly ConcurrentDictionary<FeedSession, byte> sessions = new();
    private readonly List<Dictionary<string, string>> profiles = new();
    private readonly List<Candle> candles = new();
    private readonly List<Trade> trades = new();
    private readonly Dictionary<string, string> users = new();
    private readonly HashSet<string> tokens = new();
    private readonly List<(string Signature, string Name, string Type)> datapoints = new();
    private readonly List<(string Symbol, string Type, Dictionary<string, string> Values)> instruments = new();

    public DxFeedTestServer()
    {
        feed = new TcpListener(IPAddress.Loopback, 0);
        feed.Start();
        FeedAddress = "127.0.0.1:" + ((IPEndPoint)feed.LocalEndpoint).Port;
        _ = AcceptFeed();

        var probe = new TcpListener(IPAddress.Loopback, 0);
        probe.Start();
        var port = ((IPEndPoint)probe.LocalEndpoint).Port;
        probe.Stop();
        HttpUrl = $"http://127.0.0.1:{port}";
        http.Prefixes.Add(HttpUrl + "/");
        http.Start();
        _ = AcceptHttp();
    }

    public string HttpUrl { get; }
    public string FeedAddress { get; }
    public string TokenUrl => HttpUrl + "/api/v1/token";
    public string IpfUrl => HttpUrl + "/ipf";
    public string ScheduleUrl => HttpUrl + "/schedule-view/per-calendar-day";
    public string CandledataUrl => HttpUrl + "/candledata";
    public string ScreenerConfigUrl => HttpUrl + "/scan/equity/api/config";
    public string ScreenerSnapshotUrl => HttpUrl + "/scan/equity/api/scanner/snapshot";

    /// <summary>Subscriptions the token endpoint reports for its users.</summary>
    public string[] ActiveSubscriptions { get; set; } = { "NTV" };

    /// <summary>The last query string the profile service got.</summary>
    public string LastIpfQuery { get; private set; }

    /// <summary>A token issued for this feed elsewhere (a firm's login service gives its users dxFeed tokens).</summary>
    public void AddToken(string token)
    {
        lock (tokens)
            tokens.Add(token);
    }

    public void AddUser(string login, string password)
    {
        lock (users)
            users[login] = password;
    }

    /// <summary>A profile with its fields (TYPE, SYMBOL, DESCRIPTION, EXCHANGES, CURRENCY, PRODUCT, UNDERLYING, ...).</summary>
    public void AddProfile(params (string Field, string Value)[] fields)
    {
        lock (profiles)
            profiles.Add(fields.ToDictionary(f => f.Field, f => f.Value));
    }

    public void AddCandle(Candle candle)
    {
        lock (candles)
            candles.Add(candle);
    }

    public void AddTrade(Trade trade)
    {
        lock (trades)
            trades.Add(trade);
    }

    /// <summary>A datapoint the screener offers: its signature, name (the expression it is asked by) and type (number/string).</summary>
    public void AddScreenerDatapoint(string signature, string name, string type)
    {
        lock (datapoints)
            datapoints.Add((signature, name, type));
    }

    /// <summary>An instrument the screener scans (category UNDERLYING): its symbol, type and its values by datapoint expression.</summary>
    public void AddScreenerInstrument(string symbol, string type, params (string Expr, string Value)[] values)
    {
        lock (instruments)
            instruments.Add((symbol, type, values.ToDictionary(v => v.Expr, v => v.Value)));
    }

    /// <summary>Number of feed connections subscribed to the event type for the symbol.</summary>
    public int SubscribersOf(string type, string symbol) => sessions.Keys.Count(s => s.Has(type, symbol));

    /// <summary>Number of subscriptions (ids) of all feed connections that hold the event type for the symbol.</summary>
    public int SubscriptionsOf(string type, string symbol) => sessions.Keys.Sum(s => s.Count(type, symbol));

    public int PublishQuote(string symbol, double bid, double bidSize, double ask, double askSize, DateTime time) =>
        Publish("Quote", symbol, $"Scope=Composite\tTime={Ms(time)}\tBidTime={Ms(time)}\tAskTime={Ms(time)}\tBidPrice={F(bid)}\tBidSize={F(bidSize)}\tAskPrice={F(ask)}\tAskSize={F(askSize)}");

    public int PublishTimeAndSale(string symbol, double price, double size, string side, DateTime time) =>
        Publish("TimeAndSale", symbol, $"Scope=Composite\tTime={Ms(time)}\tPrice={F(price)}\tSize={F(size)}\tSide={side}\tValid=true");

    /// <summary>An order of the symbol's book (flags as stubs/DxFeed's EventFlag, e.g. 4 begins a snapshot, 2 removes).</summary>
    public int PublishOrder(string symbol, long index, string side, double price, double size, int flags) =>
        Publish("Order", symbol, $"Scope=Order\tIndex={index}\tSide={side}\tPrice={F(price)}\tSize={F(size)}\tFlags={flags}\tTime={Ms(DateTime.UtcNow)}");

    private int Publish(string type, string symbol, string fields)
    {
        var count = 0;
        foreach (var s in sessions.Keys.Where(s => s.Has(type, symbol)))
        {
            s.Send($"EVENT\t{type}\t{symbol}\t{fields}");
            count++;
        }
        return count;
    }

    private static string F(double d) => d.ToString(CultureInfo.InvariantCulture);
    private static long Ms(DateTime t) => (long)(t - DateTime.UnixEpoch).TotalMilliseconds;

    // ---- HTTP ----

    private async Task AcceptHttp()
    {
        while (!stop.IsCancellationRequested)
        {
            HttpListenerContext context;
            try { context = await http.GetContextAsync(); }
            catch { return; }
            _ = Task.Run(() => Serve(context));
        }
    }

    private void Serve(HttpListenerContext context)
    {
        var request = context.Request;
        var response = context.Response;
        try
        {
            var body = new StreamReader(request.InputStream, Encoding.UTF8).ReadToEnd();
            var (status, type, bytes) = request.Url.AbsolutePath switch
            {
                "/api/v1/token" => Text(200, "application/json", Token(body)),
                "/ipf" => Text(200, "text/plain", Ipf(request.Url.Query.TrimStart('?'))),
                "/schedule-view/per-calendar-day" => Text(200, "application/json", Schedule(body)),
                "/candledata" => Candledata(request),
                "/scan/equity/api/config" or "/scan/equity/api/scanner/snapshot" when !Authorized(request) => Text(401, "text/plain", "unauthorized"),
                "/scan/equity/api/config" => Text(200, "application/json", ScreenerConfig()),
                "/scan/equity/api/scanner/snapshot" => ScreenerSnapshot(body),
                _ => Text(404, "text/plain", "not found")
            };
            response.StatusCode = status;
            response.ContentType = type;
            response.OutputStream.Write(bytes);
        }
        catch (Exception ex)
        {
            response.StatusCode = 500;
            response.OutputStream.Write(Encoding.UTF8.GetBytes(ex.Message));
        }
        response.Close();
    }

    private static (int, string, byte[]) Text(int status, string type, string text) => (status, type, Encoding.UTF8.GetBytes(text));

    private string Token(string body)
    {
        var json = JsonNode.Parse(body);
        var login = json?["login"]?.GetValue<string>();
        var password = json?["password"]?.GetValue<string>();
        bool ok;
        lock (users)
            ok = login != null && users.TryGetValue(login, out var p) && p == password;
        if (!ok)
            return JsonSerializer.Serialize(new { status = "FAIL", reason = "Invalid login or password", details = ActiveSubscriptions });
        var token = Guid.NewGuid().ToString("N");
        lock (tokens)
            tokens.Add(token);
        return JsonSerializer.Serialize(new { status = "OK", token, details = ActiveSubscriptions });
    }

    private static string[] Values(Dictionary<string, string> query, string key) =>
        query.TryGetValue(key, out var v) ? v.Split(',', StringSplitOptions.RemoveEmptyEntries) : null;

    private static bool Matches(string value, string[] patterns) =>
        patterns == null || patterns.Any(p => p.Trim('*') is var core && (p.StartsWith('*') ? (p.EndsWith('*') ? value.Contains(core) : value.EndsWith(core)) : p.EndsWith('*') ? value.StartsWith(core) : value == core));

    private string Ipf(string query)
    {
        LastIpfQuery = Uri.UnescapeDataString(query);
        var q = query.Split('&', StringSplitOptions.RemoveEmptyEntries).Select(p => p.Split('=', 2))
            .ToDictionary(p => p[0], p => p.Length > 1 ? Uri.UnescapeDataString(p[1]) : string.Empty);
        var types = Values(q, "TYPE");
        var products = Values(q, "PRODUCT");
        var symbols = Values(q, "SYMBOL");
        var underlyings = Values(q, "UNDERLYING");
        var current = Values(q, "currentFutures");
        q.TryGetValue("text", out var text);

        List<Dictionary<string, string>> found;
        lock (profiles)
            found = profiles.Where(p =>
                    Matches(p.GetValueOrDefault("TYPE", ""), types) &&
                    Matches(p.GetValueOrDefault("PRODUCT", ""), products) &&
                    Matches(p.GetValueOrDefault("SYMBOL", ""), symbols) &&
                    Matches(p.GetValueOrDefault("UNDERLYING", ""), underlyings) &&
                    (string.IsNullOrEmpty(text) || (text.StartsWith('=') ? p.GetValueOrDefault("SYMBOL", "") == text[1..] :
                        p.GetValueOrDefault("SYMBOL", "").Contains(text, StringComparison.OrdinalIgnoreCase) ||
                        p.GetValueOrDefault("DESCRIPTION", "").Contains(text, StringComparison.OrdinalIgnoreCase))))
                .ToList();
        if (current != null)
        {
            // The front contract of each root: the FUTURE of that product expiring first.
            found = current.Select(root => found.Where(p => p.GetValueOrDefault("TYPE") == "FUTURE" && p.GetValueOrDefault("PRODUCT") == root)
                    .OrderBy(p => p.GetValueOrDefault("EXPIRATION", "")).FirstOrDefault())
                .Where(p => p != null).ToList();
        }

        var sb = new StringBuilder();
        foreach (var group in found.GroupBy(p => p["TYPE"]))
        {
            var fields = group.SelectMany(p => p.Keys).Where(k => k != "TYPE").Distinct().ToArray();
            sb.Append('#').Append(group.Key).Append("::=TYPE,").Append(string.Join(",", fields)).Append('\n');
            foreach (var p in group)
                sb.Append(group.Key).Append(',').Append(string.Join(",", fields.Select(f => Csv(p.GetValueOrDefault(f, ""))))).Append('\n');
        }
        sb.Append("##COMPLETE\n");
        return sb.ToString();
    }

    private static string Csv(string v) => v.Contains(',') || v.Contains('"') ? "\"" + v.Replace("\"", "\"\"") + "\"" : v;

    /// <summary>Each asked schedule gets every day of the range: weekdays trade 14:30-21:00 UTC, weekends are holidays.</summary>
    private static string Schedule(string body)
    {
        var json = JsonNode.Parse(body);
        var start = DateTime.ParseExact(json["start"].GetValue<string>(), "yyyy-MM-dd", CultureInfo.InvariantCulture);
        var end = DateTime.ParseExact(json["stop"].GetValue<string>(), "yyyy-MM-dd", CultureInfo.InvariantCulture);
        var result = new JsonArray();
        foreach (var id in json["schedules"].AsArray().Select(n => n.GetValue<string>()))
        {
            var days = new JsonArray();
            for (var d = start; d <= end; d = d.AddDays(1))
            {
                var weekend = d.DayOfWeek is DayOfWeek.Saturday or DayOfWeek.Sunday;
                var sessionsOfDay = new JsonArray();
                if (!weekend)
                    sessionsOfDay.Add(new JsonObject
                    {
                        ["startTime"] = d.AddHours(14.5).ToString("yyyy-MM-ddTHH:mm:ssZ", CultureInfo.InvariantCulture),
                        ["endTime"] = d.AddHours(21).ToString("yyyy-MM-ddTHH:mm:ssZ", CultureInfo.InvariantCulture),
                        ["type"] = "REGULAR"
                    });
                days.Add(new JsonObject { ["id"] = d.ToString("yyyy-MM-dd"), ["isHoliday"] = weekend, ["isShort"] = false, ["sessions"] = sessionsOfDay });
            }
            result.Add(new JsonObject { [id] = new JsonObject { ["schedule"] = new JsonObject { ["name"] = id, ["timeZone"] = "UTC", ["days"] = days } } });
        }
        return result.ToJsonString();
    }

    private bool Authorized(HttpListenerRequest request)
    {
        var auth = request.Headers["Authorization"] ?? string.Empty;
        lock (tokens)
            return auth.StartsWith("Bearer ") && tokens.Contains(auth[7..]);
    }

    private string ScreenerConfig()
    {
        JsonArray types, points;
        lock (instruments)
            types = new JsonArray(instruments.Select(i => i.Type).Distinct().Select(t => (JsonNode)t).ToArray());
        lock (datapoints)
            points = new JsonArray(datapoints.Select(d => (JsonNode)new JsonObject
                { ["instrumentCategory"] = "UNDERLYING", ["signature"] = d.Signature, ["name"] = d.Name, ["type"] = d.Type, ["parameters"] = new JsonArray() }).ToArray());
        return new JsonObject { ["instrumentCategories"] = new JsonArray(new JsonObject { ["name"] = "UNDERLYING", ["types"] = types }), ["datapoints"] = points }.ToJsonString();
    }

    /// <summary>The instruments every selector lists and every filter passes (one of its alternatives holds, or none with
    /// "not"), at most snapshotSize, each with the values of all asked datapoints.</summary>
    private (int, string, byte[]) ScreenerSnapshot(string body)
    {
        var json = JsonNode.Parse(body);
        var exprs = json["datapoints"].AsArray().Select(d => d["expr"].GetValue<string>()).ToArray();
        var filters = json["filters"].AsArray().Select(f => (Datapoint: f["datapoint"].GetValue<int>(), Alternatives: f["alternatives"].AsArray())).ToList();
        if (filters.Any(f => f.Datapoint >= exprs.Length || f.Alternatives.Any(a => a["predicate"] == null)))
            return Text(400, "text/plain", "a filter without its datapoint or predicate");
        var selectors = json["selectors"].AsArray().Select(s => (Select: s["select"].GetValue<string>(), Values: s["values"].AsArray().Select(v => v.GetValue<string>()).ToHashSet())).ToList();

        static bool Holds(string value, JsonNode alternative)
        {
            var arg = alternative["args"].AsArray()[0].GetValue<string>();
            var c = double.TryParse(value, NumberStyles.Float, CultureInfo.InvariantCulture, out var v) && double.TryParse(arg, NumberStyles.Float, CultureInfo.InvariantCulture, out var a)
                ? v.CompareTo(a) : string.CompareOrdinal(value, arg);
            var holds = alternative["predicate"].GetValue<string>() switch { "==" => c == 0, "<" => c < 0, "<=" => c <= 0, ">" => c > 0, ">=" => c >= 0, _ => false };
            return holds != (alternative["not"]?.GetValue<bool>() ?? false);
        }

        var entries = new JsonArray();
        lock (instruments)
            foreach (var i in instruments.Where(i => selectors.All(s => s.Values.Contains(s.Select == "type" ? i.Type : i.Symbol)) &&
                         filters.All(f => i.Values.TryGetValue(exprs[f.Datapoint], out var value) && f.Alternatives.Any(a => Holds(value, a))))
                         .Take(json["options"]["snapshotSize"].GetValue<int>()))
                entries.Add(new JsonObject { ["symbol"] = i.Symbol, ["outputs"] = new JsonArray(exprs.Select(e => (JsonNode)i.Values.GetValueOrDefault(e, "")).ToArray()) });
        var names = new JsonArray(json["datapoints"].AsArray().Select(d => (JsonNode)(d["name"]?.GetValue<string>() ?? d["expr"].GetValue<string>())).ToArray());
        return Text(200, "application/json", new JsonObject { ["outputNames"] = names, ["entries"] = entries }.ToJsonString());
    }

    private (int, string, byte[]) Candledata(HttpListenerRequest request)
    {
        if (!Authorized(request))
            return Text(401, "text/plain", "unauthorized");

        var q = request.QueryString;
        var symbol = q["symbols"].Replace("[%26]", "&").Replace("[%23]", "#");
        var baseSymbol = symbol.Split('{')[0].Split('&')[0];
        var from = DateTime.ParseExact(q["start"], "yyyyMMdd-HHmmss-0000", CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal | DateTimeStyles.AssumeUniversal);
        var to = DateTime.ParseExact(q["stop"], "yyyyMMdd-HHmmss-0000", CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal | DateTimeStyles.AssumeUniversal);
        static string T(DateTime t) => t.ToString("yyyyMMdd-HHmmss.fff", CultureInfo.InvariantCulture) + "+00:00";

        var sb = new StringBuilder();
        if (q["records"] == "Candle")
        {
            sb.Append("=Candle\tEventSymbol\tEventTime\tCount\tOpen\tHigh\tLow\tClose\tVolume\n");
            lock (candles)
                foreach (var c in candles.Where(c => c.Symbol == baseSymbol && c.Time >= from && c.Time <= to).OrderBy(c => c.Time))
                    sb.Append($"Candle\t{symbol}\t{T(c.Time)}\t{c.Count}\t{F(c.Open)}\t{F(c.High)}\t{F(c.Low)}\t{F(c.Close)}\t{F(c.Volume)}\n");
        }
        else
        {
            sb.Append("=TimeAndSale\tEventSymbol\tEventTime\tExchangeCode\tPrice\tSize\tBidPrice\tAskPrice\tSaleConditions\tFlags\tBuyer\tSeller\n");
            lock (trades)
                foreach (var t in trades.Where(t => t.Symbol == baseSymbol && t.Time >= from && t.Time <= to).OrderBy(t => t.Time))
                    // Flags: bit 2 marks a valid tick, bits 5 and 6 a buy or sell aggressor.
                    sb.Append($"TimeAndSale\t{symbol}\t{T(t.Time)}\t\\0\t{F(t.Price)}\t{F(t.Size)}\tNaN\tNaN\t\t{4 | (t.Side == "Buy" ? 32 : t.Side == "Sell" ? 64 : 0)}\t\\NULL\t\\NULL\n");
        }
        sb.Append("==\n");

        var output = new MemoryStream();
        using (var gz = new GZipStream(output, CompressionLevel.Fastest, true))
            gz.Write(Encoding.UTF8.GetBytes(sb.ToString()));
        return (200, "application/gzip", output.ToArray());
    }

    // ---- feed ----

    private async Task AcceptFeed()
    {
        while (!stop.IsCancellationRequested)
        {
            TcpClient client;
            try { client = await feed.AcceptTcpClientAsync(stop.Token); }
            catch { return; }
            var session = new FeedSession(this, client);
            sessions[session] = 0;
            _ = Task.Run(() => { session.Run(); sessions.TryRemove(session, out _); });
        }
    }

    private sealed class FeedSession
    {
        private readonly DxFeedTestServer server;
        private readonly TcpClient client;
        private readonly StreamWriter writer;
        private readonly HashSet<(string Id, string Type, string Symbol)> subscriptions = new();
        private bool authorized;

        public FeedSession(DxFeedTestServer server, TcpClient client)
        {
            this.server = server;
            this.client = client;
            writer = new StreamWriter(client.GetStream(), new UTF8Encoding(false)) { AutoFlush = true, NewLine = "\n" };
        }

        public bool Has(string type, string symbol) => Count(type, symbol) > 0;

        public int Count(string type, string symbol)
        {
            lock (subscriptions)
                return authorized ? subscriptions.Count(s => s.Type == type && s.Symbol == symbol) : 0;
        }

        public void Send(string line)
        {
            try
            {
                lock (writer)
                    writer.WriteLine(line);
            }
            catch { }
        }

        public void Close()
        {
            try { client.Close(); } catch { }
        }

        public void Run()
        {
            try
            {
                var reader = new StreamReader(client.GetStream(), Encoding.UTF8);
                string line;
                while ((line = reader.ReadLine()) != null)
                {
                    var p = line.Split('\t');
                    switch (p[0])
                    {
                        case "AUTH":
                            lock (server.tokens)
                                authorized = p.Length > 1 && server.tokens.Contains(p[1]);
                            Send(authorized ? "AUTH\tOK" : "AUTH\tFAIL");
                            break;
                        case "SUB":
                            lock (subscriptions)
                                subscriptions.Add((p[1], p[2], p[3]));
                            break;
                        case "UNSUB":
                            lock (subscriptions)
                                subscriptions.Remove((p[1], p[2], p[3]));
                            break;
                        case "SNAPSHOT":
                            if (authorized)
                                Snapshot(p[1], p[2], DateTime.UnixEpoch.AddMilliseconds(long.Parse(p[3])));
                            break;
                    }
                }
            }
            catch { }
            client.Close();
        }

        private void Snapshot(string id, string candleSymbol, DateTime from)
        {
            var baseSymbol = candleSymbol.Split('{')[0].Split('&')[0];
            List<Candle> list;
            lock (server.candles)
                list = server.candles.Where(c => c.Symbol == baseSymbol && c.Time >= from).OrderByDescending(c => c.Time).ToList();
            foreach (var c in list)
                Send($"EVENT\tCandle\t{candleSymbol}\tsub={id}\tTime={Ms(c.Time)}\tOpen={F(c.Open)}\tHigh={F(c.High)}\tLow={F(c.Low)}\tClose={F(c.Close)}\tVolume={F(c.Volume)}\tCount={c.Count}");
            Send("END\t" + id);
        }
    }

    public void Dispose()
    {
        stop.Cancel();
        try { http.Stop(); } catch { }
        feed.Stop();
        foreach (var s in sessions.Keys)
            s.Close();
    }
}
