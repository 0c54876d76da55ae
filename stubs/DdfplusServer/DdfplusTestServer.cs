// Stands in for: the market-data vendor's web services and stream server that 003_JaldeNor calls. A small server on
// 127.0.0.1 (free port) holding one user, instruments by exchange, option chains and trades:
//   GET /getusersettings.php?username=&password=  user settings XML (status, allowed exchanges, symbol limit, servers)
//   GET /instruments/?exchange=X | ?lookup=S       the exchange's instruments / the instrument named S (XML)
//   GET /json/options/?root=R                      the option series of R (JSON)
//   GET /history/queryeod.ashx, queryminutes.ashx, queryticks.ashx   daily bars, N-minute bars (built from the held
//        trades in [start, end]) and the trades themselves, as CSV lines; wrong credentials answer 401
//   WS  /stream                                    login, then symbol lists; quotes, books and OHLC are pushed to the
//        sessions whose list names the symbol (an entry's symbol is its leading run of letters, digits and .^$-_;
//        what follows, the entry's flags, is not read)
// Times are the exchange's local times, as the vendor's services give them.
using System.Globalization;
using System.Net;
using System.Text;
using System.Text.Json.Nodes;
using System.Xml.Linq;
using ExchangeServers;

namespace DdfplusServer;

public sealed class DdfplusTestServer : LocalServer
{
    private const string SYMBOLS = "symbols";
    private const string LOGGED_IN = "loggedIn";
    private static readonly CultureInfo Inv = CultureInfo.InvariantCulture;

    private readonly string user;
    private readonly string password;
    private readonly List<XElement> instruments = new();
    private readonly Dictionary<string, JsonObject> optionRoots = new();
    private readonly Dictionary<string, List<(DateTime Time, double Price, double Size)>> trades = new();

    public DdfplusTestServer(string user, string password)
    {
        this.user = user;
        this.password = password;
    }

    /// <summary>Exchanges the user may see (empty: the user settings name none).</summary>
    public List<string> AllowedExchanges { get; } = new();
    public int MaxSymbols { get; set; } = 100;
    public string HistoryUrl => HttpUrl + "/history/";

    /// <summary>Requests answered, by path.</summary>
    public List<string> RequestLog { get; } = new();

    public void AddInstrument(string exchange, string symbol, string cfi, string description, string ddfExchange,
        string tickMultiplier = "A", int tickDenominator = 25, double dollarsPerPoint = 50, string expirationCode = null,
        string expire = null, string timezone = "CentralTime")
    {
        var e = new XElement("instrument",
            new XAttribute("guid", "G-" + symbol), new XAttribute("symbol", symbol), new XAttribute("symbol_cfi", cfi),
            new XAttribute("description", description), new XAttribute("exchange_channel", exchange),
            new XAttribute("exchange_description", exchange + " exchange"), new XAttribute("exchange_ddf", ddfExchange),
            new XAttribute("ticksize_multiplier", tickMultiplier), new XAttribute("ticksize_denominator", tickDenominator),
            new XAttribute("dollars_per_point", dollarsPerPoint.ToString(Inv)), new XAttribute("timezone_name", timezone),
            new XAttribute("currency_code", "USD"));
        if (expirationCode != null)
        {
            e.Add(new XAttribute("expiration_code", expirationCode), new XAttribute("underlier_ddf", string.Empty));
        }
        if (expire != null)
            e.Add(new XAttribute("symbol_expire", expire));
        lock (instruments)
            instruments.Add(e);
    }

    public void AddOptionSerie(string root, string name, string expire, string underlier, params (string Name, double Strike, bool Put)[] options)
    {
        var opts = new JsonObject();
        foreach (var o in options)
            opts[o.Name] = new JsonObject { ["strike"] = o.Strike, ["option_type"] = o.Put ? "p" : "c" };
        lock (optionRoots)
        {
            if (!optionRoots.TryGetValue(root, out var series))
                optionRoots[root] = series = new JsonObject();
            series[name] = new JsonObject { ["symbol_expire"] = expire, ["underlier_name"] = underlier, ["options"] = opts };
        }
    }

    public void AddTrade(string symbol, DateTime time, double price, double size)
    {
        lock (trades)
        {
            if (!trades.TryGetValue(symbol, out var list))
                trades[symbol] = list = new();
            list.Add((time, price, size));
        }
    }

    /// <summary>Whether a stream session asks for the symbol.</summary>
    public bool IsStreamed(string symbol) => Sessions.Any(s => Wants(s, symbol));

    /// <summary>
    /// Pushes a quote (a refresh when sessions are given with refresh set, a trade when trade is set) to the sessions
    /// asking for the symbol; returns how many got it.
    /// </summary>
    public int PublishQuote(string symbol, char exchange, string exchangeCode, DateTime time, double bid, int bidSize, double ask, int askSize,
        bool refresh = false, bool trade = false, IDictionary<string, JsonObject> sessions = null)
    {
        var m = new JsonObject
        {
            ["type"] = "quote", ["symbol"] = symbol, ["exchange"] = exchange.ToString(), ["exchangeCode"] = exchangeCode,
            ["refresh"] = refresh, ["trade"] = trade, ["bid"] = bid, ["bidSize"] = bidSize, ["ask"] = ask, ["askSize"] = askSize,
            ["time"] = time.ToString("s", Inv)
        };
        if (sessions != null)
        {
            var s = new JsonObject();
            foreach (var kv in sessions)
                s[kv.Key] = kv.Value.DeepClone();
            m["sessions"] = s;
        }
        return Push(symbol, m);
    }

    /// <summary>A session record for PublishQuote (last price and size, open/high/low, previous, change, volume, open interest).</summary>
    public static JsonObject Session(DateTime time, double last, int lastSize, double open = 0, double high = 0, double low = 0,
        double previous = 0, double? change = null, int volume = 0, int openInterest = 0)
    {
        var s = new JsonObject
        {
            ["time"] = time.ToString("s", Inv), ["last"] = last, ["lastSize"] = lastSize, ["open"] = open, ["high"] = high,
            ["low"] = low, ["previous"] = previous, ["volume"] = volume, ["openInterest"] = openInterest
        };
        if (change != null)
            s["change"] = change.Value;
        return s;
    }

    public int PublishBook(string symbol, DateTime time, (double Price, int Size)[] asks, (double Price, int Size)[] bids)
        => Push(symbol, new JsonObject
        {
            ["type"] = "book", ["symbol"] = symbol, ["time"] = time.ToString("s", Inv),
            ["asks"] = new JsonArray(asks.Select(a => (JsonNode)new JsonArray(a.Price, a.Size)).ToArray()),
            ["bids"] = new JsonArray(bids.Select(b => (JsonNode)new JsonArray(b.Price, b.Size)).ToArray())
        });

    private int Push(string symbol, JsonObject message)
    {
        var targets = Sessions.Where(s => Wants(s, symbol)).ToArray();
        var text = message.ToJsonString();
        foreach (var session in targets)
            session.Send(text);
        return targets.Length;
    }

    private static bool Wants(WebSocketSession session, string symbol)
        => session.State.TryGetValue(SYMBOLS, out var list) && ((HashSet<string>)list).Contains(symbol);

    protected override void OnMessage(WebSocketSession session, string text)
    {
        var m = JsonNode.Parse(text)!.AsObject();
        switch ((string)m["op"])
        {
            case "login":
                if ((string)m["username"] == user && (string)m["password"] == password)
                {
                    session.State[LOGGED_IN] = true;
                    session.Send(new JsonObject { ["type"] = "status", ["status"] = "connected" }.ToJsonString());
                }
                else
                {
                    session.Send(new JsonObject { ["type"] = "status", ["status"] = "refused" }.ToJsonString());
                    session.Drop();
                }
                break;
            case "symbols" when session.State.ContainsKey(LOGGED_IN):
                var names = ((string)m["symbols"] ?? string.Empty).Split(',', StringSplitOptions.RemoveEmptyEntries)
                    .Select(e => new string(e.Trim().TakeWhile(c => char.IsLetterOrDigit(c) || ".^$-_".Contains(c)).ToArray()))
                    .Where(n => n.Length > 0);
                session.State[SYMBOLS] = new HashSet<string>(names);
                break;
        }
    }

    protected override HttpResponseData OnHttp(HttpRequestData request)
    {
        lock (RequestLog)
            RequestLog.Add(request.Path);
        var q = request.QueryParameters;
        switch (request.Path)
        {
            case "/getusersettings.php":
                return Xml(UserSettings(q.GetValueOrDefault("username"), q.GetValueOrDefault("password")));
            case "/instruments/":
            {
                List<XElement> found;
                lock (instruments)
                    found = q.TryGetValue("exchange", out var ex)
                        ? instruments.Where(i => (string)i.Attribute("exchange_channel") == ex).ToList()
                        : instruments.Where(i => (string)i.Attribute("symbol") == q.GetValueOrDefault("lookup")).ToList();
                return Xml(new XElement("instruments", found.Select(i => new XElement(i))));
            }
            case "/json/options/":
            {
                var root = q.GetValueOrDefault("root") ?? string.Empty;
                lock (optionRoots)
                    return optionRoots.TryGetValue(root, out var series)
                        ? new HttpResponseData(200, new JsonObject { [root] = series.DeepClone() }.ToJsonString())
                        : new HttpResponseData(200, "{}");
            }
            case "/history/queryeod.ashx":
            case "/history/queryminutes.ashx":
            case "/history/queryticks.ashx":
                return History(request.Path, q);
        }
        return new HttpResponseData(404, "not found", "text/plain");
    }

    private XElement UserSettings(string u, string p)
    {
        var valid = u == user && p == password;
        return new XElement("usersettings",
            new XElement("instruments", new XAttribute("status", valid ? "valid" : "invalid"),
                new XElement("httpauth", new XAttribute("exchange", valid ? string.Join(",", AllowedExchanges) : string.Empty)),
                new XElement("flags", new XAttribute("history_symbolmax", MaxSymbols))),
            new XElement("serverlist",
                new XElement("server", new XAttribute("type", "prices"), new XAttribute("url", $"127.0.0.1:{Port}")),
                new XElement("server", new XAttribute("type", "historical"), new XAttribute("url", HistoryUrl))));
    }

    private HttpResponseData History(string path, IReadOnlyDictionary<string, string> q)
    {
        if (q.GetValueOrDefault("username") != user || q.GetValueOrDefault("password") != password)
            return new HttpResponseData(401, "unauthorized", "text/plain");
        var symbol = q.GetValueOrDefault("symbol");
        List<(DateTime Time, double Price, double Size)> list;
        lock (trades)
            list = trades.TryGetValue(symbol ?? string.Empty, out var l) ? l.OrderBy(t => t.Time).ToList() : new();
        var sb = new StringBuilder();
        if (path.EndsWith("queryeod.ashx"))
        {
            var from = DateTime.ParseExact(q["start"], "yyyyMMdd", Inv);
            var to = DateTime.ParseExact(q["end"], "yyyyMMdd", Inv);
            foreach (var day in list.Where(t => t.Time.Date >= from && t.Time.Date <= to).GroupBy(t => t.Time.Date))
                sb.Append(symbol).Append(',').Append(day.Key.ToString("yyyyMMdd", Inv)).Append(',').Append(Ohlcv(day)).Append('\n');
        }
        else
        {
            var from = DateTime.Parse(q["start"], Inv);
            var to = DateTime.Parse(q["end"], Inv);
            var inRange = list.Where(t => t.Time >= from && t.Time <= to);
            if (path.EndsWith("queryticks.ashx"))
            {
                foreach (var t in inRange)
                    sb.Append(t.Time.ToString("yyyy/MM/dd HH:mm:ss.fff", Inv)).Append(',').Append(t.Time.ToString("yyyyMMdd", Inv))
                        .Append(",T,").Append(t.Price.ToString(Inv)).Append(',').Append(t.Size.ToString(Inv)).Append('\n');
            }
            else
            {
                var minutes = int.Parse(q.GetValueOrDefault("interval") ?? "1", Inv);
                foreach (var bar in inRange.GroupBy(t => new DateTime(t.Time.Ticks - t.Time.Ticks % TimeSpan.FromMinutes(minutes).Ticks)))
                    sb.Append(bar.Key.ToString("yyyy/MM/dd HH:mm:ss", Inv)).Append(',').Append(bar.Key.ToString("yyyyMMdd", Inv))
                        .Append(',').Append(Ohlcv(bar)).Append('\n');
            }
        }
        return new HttpResponseData(200, sb.ToString(), "text/plain");
    }

    private static string Ohlcv(IEnumerable<(DateTime Time, double Price, double Size)> trades)
    {
        var t = trades.ToList();
        return string.Join(",", new[] { t[0].Price, t.Max(x => x.Price), t.Min(x => x.Price), t[^1].Price, t.Sum(x => x.Size) }.Select(v => v.ToString(Inv)));
    }

    private static HttpResponseData Xml(XElement e) => new(200, e.ToString(), "text/xml");
}
