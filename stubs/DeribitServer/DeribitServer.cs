// Stands in for: the Deribit exchange's JSON-RPC API over WebSocket (ws://127.0.0.1:<port>/ws/api/v2), for 025's
// client (DeribitApiClient on DeribitWebSocketApi). Requests come as JSON-RPC ("id", "method", "params"). The client names its
// methods, parameter keys, reply keys and channel types through its hidden string tables, which are not in the
// repository: here they are the markers those tables return ("{낸}", "{냎낣.냎낒냶}"...), taken as the client sends and
// reads them. Served: the signed login (HMAC-SHA256 of "timestamp\nnonce\ndata" with the client secret), the currency
// and instrument lists, chart bars (public/get_tradingview_chart_data), trades by instrument and time, subscribe and
// unsubscribe, and pushes on the quote, trade, ticker and book channels of the subscribed instruments (a new quote subscriber gets the
// instrument's last quote; mended: it got nothing until the next). The private (account and
// trading) methods are in DeribitServer.Trading.cs.
using System.Collections.Concurrent;
using System.Security.Cryptography;
using System.Text;
using ExchangeServers;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace DeribitServer;

public sealed partial class DeribitExchange : LocalServer
{
    // Keys and values the client reads and sends (its table's markers).
    private const string Id = "{냆}", Result = "{냘}", Error = "{냼}", NotifyMethod = "{냞}", NotifyParams = "{넄}",
        Subscription = "{냮}", Channel = "{냖}", Data = "{냴}", Separator = "{낾}";
    public const string QuoteType = "{낺}", TradeType = "{낚}", TickerType = "{냸}";
    private const string Currencies = "{낸}", Instruments = "{낦}", Subscribe = "{낢}", Unsubscribe = "{낶}",
        ChartData = "public/get_tradingview_chart_data", Auth = "{냎낣.냎낒냶}", Trades = "{냎낣.냎낒냎}";
    public const string FutureKind = "{낒냸}", OptionKind = "{낒낦}";

    private readonly string clientId;
    private readonly string clientSecret;
    private readonly List<JObject> currencies = new();
    private readonly List<(string Currency, string Kind, JObject Instrument)> instruments = new();
    private readonly ConcurrentDictionary<string, List<(long Time, decimal Price, decimal Amount, bool Buy, string Id)>> trades = new();
    private readonly ConcurrentDictionary<string, List<(long Time, decimal Open, decimal High, decimal Low, decimal Close, decimal Cost)>> bars = new();

    public DeribitExchange(string clientId, string clientSecret)
    {
        this.clientId = clientId;
        this.clientSecret = clientSecret;
    }

    public string Url => WsUrl("/ws/api/v2");

    /// <summary>Every method asked, in order.</summary>
    public ConcurrentQueue<string> Methods { get; } = new();

    public void AddCurrency(string currency, string name, int feePrecision) =>
        currencies.Add(new JObject { ["currency"] = currency, ["currency_long"] = name, ["fee_precision"] = feePrecision });

    /// <summary>Adds an instrument; kind is FutureKind or OptionKind as the client asks them.</summary>
    public void AddInstrument(string currency, string kind, JObject instrument) => instruments.Add((currency, kind, instrument));

    public void AddTrade(string instrument, DateTime time, decimal price, decimal amount, bool buy) =>
        trades.GetOrAdd(instrument, _ => new()).Add((Ms(time), price, amount, buy, $"T{trades[instrument].Count + 1}"));

    public void AddBar(string instrument, DateTime time, decimal open, decimal high, decimal low, decimal close, decimal cost) =>
        bars.GetOrAdd(instrument, _ => new()).Add((Ms(time), open, high, low, close, cost));

    /// <summary>The channels a session holds for an instrument (the client's subscription names).</summary>
    public int SubscribersOf(string type, string instrument) =>
        Sessions.Count(s => Channels(s).Contains(type + "." + instrument));

    /// <summary>The channels all open sessions hold, as the client named them (type.instrument for the typed ones).</summary>
    public string[] AllChannels() => Sessions.SelectMany(s => { lock (Channels(s)) return Channels(s).ToArray(); }).ToArray();

    public int PublishQuote(string instrument, decimal bid, decimal bidSize, decimal ask, decimal askSize, DateTime time)
    {
        var quote = new JObject
        {
            ["instrument_name"] = instrument, ["timestamp"] = Ms(time), ["best_bid_price"] = bid, ["best_bid_amount"] = bidSize,
            ["best_ask_price"] = ask, ["best_ask_amount"] = askSize
        };
        lock (tradingLock) quotes[instrument] = quote;
        return Publish(QuoteType, instrument, quote);
    }

    public int PublishTrade(string instrument, decimal price, decimal amount, bool buy, DateTime time) =>
        Publish(TradeType, instrument, new JObject
        {
            ["instrument_name"] = instrument, ["trade_id"] = Guid.NewGuid().ToString("N"), ["price"] = price, ["amount"] = amount,
            ["direction"] = buy ? "buy" : "sell", ["timestamp"] = Ms(time)
        });

    /// <summary>Pushes an instrument's ticker (its mark volatility in percent, Greeks and day statistics) to the sessions holding its ticker
    /// channel, which the client names "{냐}" + instrument + "{냝}" (its table's markers) and reads as type.instrument.</summary>
    public int PublishTicker(string instrument, DateTime time, double markIv, double delta, double gamma, double theta, double vega, double rho)
    {
        var data = new JObject
        {
            ["instrument_name"] = instrument, ["timestamp"] = Ms(time), ["mark_iv"] = markIv, ["stats"] = DayStats(instrument, Ms(time)),
            ["greeks"] = new JObject { ["delta"] = delta, ["gamma"] = gamma, ["theta"] = theta, ["vega"] = vega, ["rho"] = rho }
        };
        var sessions = Sessions.Where(s => { lock (Channels(s)) return Channels(s).Contains("{냐}" + instrument + "{냝}"); }).ToArray();
        foreach (var session in sessions)
            Notify(session, TickerType + "." + instrument, data);
        return sessions.Length;
    }

    /// <summary>A ticker's "stats", which the exchange always sends: high, low, volume and change in percent of the
    /// instrument's trades in the 24 hours up to time (high, low and change null when it had none).</summary>
    private JObject DayStats(string instrument, long time)
    {
        var day = trades.TryGetValue(instrument, out var list)
            ? list.ToArray().Where(t => t.Time > time - 86_400_000 && t.Time <= time).OrderBy(t => t.Time).ToArray()
            : Array.Empty<(long Time, decimal Price, decimal Amount, bool Buy, string Id)>();
        if (day.Length == 0)
            return new JObject { ["high"] = null, ["low"] = null, ["volume"] = 0m, ["price_change"] = null };
        return new JObject
        {
            ["high"] = day.Max(t => t.Price), ["low"] = day.Min(t => t.Price), ["volume"] = day.Sum(t => t.Amount),
            ["price_change"] = (day[^1].Price - day[0].Price) / day[0].Price * 100m
        };
    }

    /// <summary>Pushes a book change on the book channel: levels as [action, price, amount].</summary>
    public int PublishBook(string instrument, DateTime time, (string Action, decimal Price, decimal Amount)[] asks, (string Action, decimal Price, decimal Amount)[] bids)
    {
        var data = new JObject
        {
            ["instrument_name"] = instrument, ["timestamp"] = Ms(time),
            ["asks"] = new JArray(asks.Select(l => new JArray(l.Action, l.Price, l.Amount))),
            ["bids"] = new JArray(bids.Select(l => new JArray(l.Action, l.Price, l.Amount)))
        };
        var channel = $"book.{instrument}.100ms";
        var sessions = Sessions.Where(s => Channels(s).Contains(channel)).ToArray();
        foreach (var session in sessions)
            Notify(session, channel, data);
        return sessions.Length;
    }

    protected override void OnMessage(WebSocketSession session, string text)
    {
        var request = JObject.Parse(text);
        var id = request.Value<long>("id");
        var method = request.Value<string>("method");
        var parameters = request["params"] as JObject ?? new JObject();
        Methods.Enqueue(method);
        switch (method)
        {
            case Auth:
                var signed = AsciiHmac(clientSecret, $"{parameters.Value<string>("{냎낣.냎낒냖}")}\n{parameters.Value<string>("{냎낣.냎낒냋}")}\n{parameters.Value<string>("{냎낣.냎냴}")}");
                if (parameters.Value<string>("{냎낣.냎낒냴}") != clientId || parameters.Value<string>("{냎낣.냎낒냄}") != signed)
                {
                    Reply(session, id, error: new JObject { ["code"] = 13004, ["message"] = "invalid_credentials" });
                    return;
                }
                session.State["auth"] = true;
                session.State["token"] = "token-" + id;
                Reply(session, id, new JObject { ["access_token"] = "token-" + id, ["refresh_token"] = "refresh-" + id, ["expires_in"] = 900, ["token_type"] = "bearer" });
                return;
            case Currencies:
                Reply(session, id, new JArray(currencies));
                return;
            case Instruments:
                var currency = parameters.Value<string>("{넁}");
                var kind = parameters.Value<string>("{넏}");
                Reply(session, id, new JArray(instruments.Where(i => i.Currency == currency && i.Kind == kind).Select(i => i.Instrument)));
                return;
            case ChartData:
                Reply(session, id, Chart(parameters.Value<string>("{냪}"), parameters.Value<long>("{냟}"), parameters.Value<long>("{넑}")));
                return;
            case Trades:
                Reply(session, id, TradesOf(parameters.Value<string>("{냎낣.냎냪}"), parameters.Value<long>("{냎낣.냎냟}"),
                    parameters.Value<long>("{냎낣.냎넑}"), parameters.Value<int>("{냎낣.냎났}")));
                return;
            case Subscribe:
            case Unsubscribe:
                var channels = (parameters["{냜}"] as JArray ?? new JArray()).Select(c => Normalize(c.Value<string>())).ToList();
                lock (Channels(session))
                {
                    foreach (var channel in channels)
                        if (method == Subscribe) Channels(session).Add(channel);
                        else Channels(session).Remove(channel);
                }
                Reply(session, id, new JArray(channels));
                if (method == Subscribe)
                    lock (tradingLock)
                        foreach (var channel in channels.Where(c => c.StartsWith(QuoteType + ".") && quotes.ContainsKey(c[(QuoteType.Length + 1)..])))
                            Notify(session, channel, quotes[channel[(QuoteType.Length + 1)..]]);
                return;
            default:
                if (OnTradingMessage(session, id, method, parameters))
                    return;
                Reply(session, id, "ok");
                return;
        }
    }

    private JObject Chart(string instrument, long start, long end)
    {
        var inRange = bars.TryGetValue(instrument, out var all) ? all.Where(b => b.Time >= start && b.Time <= end).OrderBy(b => b.Time).ToList() : new();
        return new JObject
        {
            // the client compares the status with its hidden table's ok and no-data words: their markers
            ["status"] = inRange.Count == 0 ? "{StatusNoData}" : "{StatusOk}",
            ["volume"] = new JArray(inRange.Select(b => b.Close > 0 ? Math.Round(b.Cost / b.Close, 8) : 0)),
            ["ticks"] = new JArray(inRange.Select(b => b.Time)),
            ["open"] = new JArray(inRange.Select(b => b.Open)),
            ["high"] = new JArray(inRange.Select(b => b.High)),
            ["low"] = new JArray(inRange.Select(b => b.Low)),
            ["close"] = new JArray(inRange.Select(b => b.Close)),
            ["cost"] = new JArray(inRange.Select(b => b.Cost)),
        };
    }

    private JObject TradesOf(string instrument, long start, long end, int count)
    {
        var inRange = trades.TryGetValue(instrument, out var all) ? all.Where(t => t.Time >= start && t.Time <= end).OrderBy(t => t.Time).ToList() : new();
        return new JObject
        {
            ["has_more"] = inRange.Count > count,
            ["trades"] = new JArray(inRange.Take(count).Select(t => new JObject
            {
                ["instrument_name"] = instrument, ["trade_id"] = t.Id, ["timestamp"] = t.Time, ["price"] = t.Price,
                ["amount"] = t.Amount, ["direction"] = t.Buy ? "buy" : "sell"
            }))
        };
    }

    /// <summary>
    /// A subscribed channel as type.instrument: the client joins type, separator marker, instrument and an interval
    /// suffix (a marker too); it reads a pushed channel's type as the text before its first dot.
    /// </summary>
    private static string Normalize(string channel)
    {
        if (channel.StartsWith("book."))
            return channel;
        var parts = channel.Split(Separator);
        return parts.Length < 2 ? channel : parts[0] + "." + parts[1].Split('{')[0];
    }

    private int Publish(string type, string instrument, JObject data)
    {
        var channel = type + "." + instrument;
        var sessions = Sessions.Where(s => Channels(s).Contains(channel)).ToArray();
        foreach (var session in sessions)
            Notify(session, channel, data);
        return sessions.Length;
    }

    private static HashSet<string> Channels(WebSocketSession session) => (HashSet<string>)session.State.GetOrAdd("channels", _ => new HashSet<string>());

    private static void Notify(WebSocketSession session, string channel, JToken data) =>
        session.Send(new JObject { [NotifyMethod] = Subscription, [NotifyParams] = new JObject { [Channel] = channel, [Data] = data } }.ToString(Formatting.None));

    private static void Reply(WebSocketSession session, long id, JToken result = null, JObject error = null)
    {
        var reply = new JObject { ["jsonrpc"] = "2.0", [Id] = id };
        if (error != null) reply[Error] = error;
        else reply[Result] = result;
        session.Send(reply.ToString(Formatting.None));
    }

    /// <summary>HMAC-SHA256 over the ASCII bytes of key and text, lower-case hex (the login signature; the client's hidden
    /// nonce and data markers hold non-ASCII letters, which the client's ASCII encoding sends as '?').</summary>
    private static string AsciiHmac(string secret, string text) =>
        Convert.ToHexString(HMACSHA256.HashData(Encoding.ASCII.GetBytes(secret), Encoding.ASCII.GetBytes(text))).ToLowerInvariant();

    private static long Ms(DateTime time) => new DateTimeOffset(time).ToUnixTimeMilliseconds();
}
