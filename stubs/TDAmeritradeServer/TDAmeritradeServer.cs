// Stands in for: the US broker's REST service (user principal, instrument search, price history, accounts with
// balances and positions, orders: place/replace/cancel/list; mended: a market order fills at once at the last
// level-one quote published, at its ask or bid, into the position and the cash, where it was only kept) and its JSON
// streamer (login, SUBS, data pushes), for 056's AmeritradeRestClient and vendor. Every REST call must carry the
// bearer token. The client's REST paths and query names (and the market order type and sell instructions) are hidden
// strings in this build (markers), so the caller hands this server the paths and names the client sends (Routes);
// the server itself computes every answer from the data it holds.
using System.Collections.Concurrent;
using System.Net;
using ExchangeServers;
using Newtonsoft.Json.Linq;

namespace TDAmeritradeServer;

public sealed class TDAmeritradeBroker : LocalServer
{
    /// <summary>The paths and query names the client sends (set by the caller from the client's own accessors).</summary>
    public sealed class RouteNames
    {
        public string UserPrincipal, Instruments, Accounts, AccountsPrefix, OrdersInfix, PlaceSuffix, HistoryPrefix, HistorySuffix;
        public string SymbolKey, ProjectionKey, FieldsKey, StartKey, EndKey, LoginCommand, MarketType;
        public string[] SellInstructions = Array.Empty<string>();
    }

    public sealed record Candle(DateTime Time, double Open, double High, double Low, double Close, long Volume);

    private readonly object sync = new();
    private long nextOrderId = 9000;

    public TDAmeritradeBroker(string token) => Token = token;

    public string Token { get; }
    public RouteNames Routes { get; } = new();
    public string StreamerHost => $"localhost:{Port}"; // by host name, as ExchangeServers.LocalServer.WsUrl says why
    public string AccountId { get; set; } = "123456789";
    public double Cash { get; set; }
    public Dictionary<string, JObject> Instruments { get; } = new();
    public Dictionary<string, List<Candle>> Candles { get; } = new();
    public Dictionary<string, (double Long, double Short, double Average)> Positions { get; } = new();
    public ConcurrentDictionary<long, JObject> Orders { get; } = new();
    public ConcurrentQueue<string> Requests { get; } = new();
    public ConcurrentDictionary<string, string> Subscriptions { get; } = new();
    private readonly ConcurrentDictionary<string, (double Bid, double Ask)> quotes = new();

    public Dictionary<string, JObject> Fundamentals { get; } = new();

    public void AddInstrument(string symbol, string exchange, string assetType, string description, double high52 = 0, double low52 = 0)
    {
        Instruments[symbol] = new JObject { ["symbol"] = symbol, ["exchange"] = exchange, ["assetType"] = assetType, ["description"] = description, ["cusip"] = "C" + symbol };
        Fundamentals[symbol] = new JObject { ["symbol"] = symbol, ["high52"] = high52, ["low52"] = low52 };
    }

    /// <summary>Sends one data entry of a service to every streamer session; returns how many got it.</summary>
    public int Publish(string service, JObject content)
    {
        if (service == "LEVELONE_QUOTES" && content["BID"] != null && content["ASK"] != null)
            quotes[(string)content["symbol"]] = ((double)content["BID"], (double)content["ASK"]);
        var text = new JObject { ["data"] = new JArray(new JObject { ["service"] = service, ["command"] = "SUBS", ["timestamp"] = 0, ["content"] = new JArray(content) }) }.ToString();
        var n = 0;
        foreach (var s in Sessions) { s.Send(text); n++; }
        return n;
    }

    protected override HttpResponseData OnHttp(HttpRequestData request)
    {
        // UriBuilder gives every path a leading slash; the route names are compared without it.
        var path = Uri.UnescapeDataString(request.Path).TrimStart('/');
        Requests.Enqueue($"{request.Method} {path}");
        if (request.Header("Authorization") != "Bearer " + Token)
            return new HttpResponseData(401, "{\"error\":\"invalid token\"}");
        var query = (request.Query ?? string.Empty).TrimStart('?').Split('&', StringSplitOptions.RemoveEmptyEntries)
            .Select(p => p.Split('=', 2)).ToDictionary(p => WebUtility.UrlDecode(p[0]), p => p.Length > 1 ? WebUtility.UrlDecode(p[1]) : string.Empty);
        var r = Routes;
        lock (sync)
        {
            if (request.Method == "GET" && path == r.UserPrincipal)
                return Json(Principal());
            if (request.Method == "GET" && path == r.Instruments)
            {
                var found = new JObject();
                var text = query.GetValueOrDefault(r.SymbolKey ?? string.Empty) ?? string.Empty;
                var withFundamental = query.GetValueOrDefault(r.ProjectionKey ?? string.Empty) == "fundamental";
                foreach (var i in Instruments.Values.Where(i => ((string)i["symbol"]).StartsWith(text, StringComparison.OrdinalIgnoreCase)))
                {
                    var item = (JObject)i.DeepClone();
                    if (withFundamental) item["fundamental"] = Fundamentals[(string)i["symbol"]];
                    found[(string)i["symbol"]] = item;
                }
                return Json(found);
            }
            if (request.Method == "GET" && path == r.Accounts)
                return Json(new JArray(new JObject { ["SecuritiesAccount"] = Account(query.GetValueOrDefault(r.FieldsKey ?? string.Empty) == "positions") }));
            if (request.Method == "GET" && path.StartsWith(r.HistoryPrefix) && path.EndsWith(r.HistorySuffix))
                return Json(History(path[r.HistoryPrefix.Length..^r.HistorySuffix.Length], query));
            if (path.StartsWith(r.AccountsPrefix + AccountId))
                return OnOrders(request, path[(r.AccountsPrefix + AccountId).Length..]);
        }

        return new HttpResponseData(404, "{\"error\":\"not found\"}");
    }

    private HttpResponseData OnOrders(HttpRequestData request, string rest)
    {
        if (request.Method == "POST" && rest == Routes.PlaceSuffix)
        {
            var order = JObject.Parse(request.Body);
            order["orderId"] = nextOrderId++;
            order["accountId"] = AccountId;
            Orders[(long)order["orderId"]] = order;
            var leg = order["orderLegCollection"]?[0];
            if ((string)order["orderType"] == Routes.MarketType && leg != null && quotes.TryGetValue((string)leg["instrument"]["symbol"], out var quote))
            {
                // a market order fills at once at the quote's ask (buy) or bid (sell), into the position and the cash
                var symbol = (string)leg["instrument"]["symbol"];
                var sell = Routes.SellInstructions.Contains((string)leg["instruction"]);
                double signed = sell ? -(double)leg["quantity"] : (double)leg["quantity"], price = sell ? quote.Bid : quote.Ask;
                var (held, shorted, average) = Positions.GetValueOrDefault(symbol);
                double net = held - shorted, now = net + signed;
                average = net == 0 || Math.Sign(now) != Math.Sign(net) ? price : Math.Sign(signed) == Math.Sign(net) ? (net * average + signed * price) / now : average;
                if (now == 0) Positions.Remove(symbol); else Positions[symbol] = (Math.Max(now, 0), Math.Max(-now, 0), average);
                Cash -= signed * price;
                order["status"] = "FILLED";
                order["filledQuantity"] = Math.Abs(signed);
            }
            return new HttpResponseData(201, string.Empty);
        }

        if (rest.StartsWith(Routes.OrdersInfix) && long.TryParse(rest[Routes.OrdersInfix.Length..], out var id))
        {
            if (!Orders.ContainsKey(id))
                return new HttpResponseData(404, "{\"error\":\"order not found\"}");
            if (request.Method == "DELETE")
            {
                Orders.TryRemove(id, out _);
                // the broker answers a cancel with an empty body
                return new HttpResponseData(200, string.Empty);
            }
        }

        return new HttpResponseData(400, "{\"error\":\"bad request\"}");
    }

    private JObject Principal() => new()
    {
        ["userId"] = "user1",
        ["accounts"] = new JArray(new JObject { ["accountId"] = AccountId, ["company"] = "AMER", ["segment"] = "AMER", ["accountCdDomainId"] = "A000000001" }),
        ["streamerInfo"] = new JObject
        {
            ["streamerSocketUrl"] = StreamerHost, ["token"] = "streamer-token", ["tokenTimestamp"] = "2024-01-02T10:00:00+0000",
            ["userGroup"] = "ACCT", ["accessLevel"] = "ACCT", ["acl"] = "AQ", ["appId"] = "APP1"
        },
        ["streamerSubscriptionKeys"] = new JObject { ["keys"] = new JArray(new JObject { ["key"] = "sub-key" }) }
    };

    private JObject Account(bool withPositions)
    {
        var account = new JObject
        {
            ["accountId"] = AccountId, ["type"] = "MARGIN",
            ["initialBalances"] = new JObject { ["cashBalance"] = Cash },
            ["currentBalances"] = new JObject { ["cashBalance"] = Cash },
            ["projectedBalances"] = new JObject { ["cashBalance"] = Cash }
        };
        if (withPositions)
            account["positions"] = new JArray(Positions.Select(p => new JObject
            {
                ["instrument"] = Instruments.TryGetValue(p.Key, out var i) ? i : new JObject { ["symbol"] = p.Key },
                ["longQuantity"] = p.Value.Long, ["shortQuantity"] = p.Value.Short, ["averagePrice"] = p.Value.Average
            }));
        return account;
    }

    private JObject History(string symbol, Dictionary<string, string> query)
    {
        var from = long.Parse(query.GetValueOrDefault(Routes.StartKey) ?? "0");
        var to = long.Parse(query.GetValueOrDefault(Routes.EndKey) ?? long.MaxValue.ToString());
        var candles = (Candles.GetValueOrDefault(symbol) ?? new List<Candle>())
            .Select(c => (c, t: new DateTimeOffset(c.Time).ToUnixTimeMilliseconds())).Where(x => x.t >= from && x.t <= to)
            .Select(x => new JObject { ["datetime"] = x.t, ["open"] = x.c.Open, ["high"] = x.c.High, ["low"] = x.c.Low, ["close"] = x.c.Close, ["volume"] = x.c.Volume })
            .ToArray();
        return new JObject { ["symbol"] = symbol, ["empty"] = candles.Length == 0, ["candles"] = new JArray(candles) };
    }

    private static HttpResponseData Json(JToken body) => new(200, body.ToString(Newtonsoft.Json.Formatting.None));

    /// <summary>Streamer: a login gets code 0 when its token is the principal's streamer token; SUBS keeps the keys per service.</summary>
    protected override void OnMessage(WebSocketSession session, string text)
    {
        var request = JObject.Parse(text);
        var command = (string)request["command"];
        var service = (string)request["service"];
        if (command == Routes.LoginCommand)
        {
            var ok = (string)request["parameters"]?["token"] == "streamer-token";
            session.Send(new JObject
            {
                ["response"] = new JArray(new JObject
                {
                    ["service"] = service, ["requestid"] = request["requestid"]?.ToString(), ["command"] = command, ["timestamp"] = 0,
                    ["content"] = new JObject { ["code"] = ok ? 0 : 3, ["msg"] = ok ? "ok" : "Login denied" }
                })
            }.ToString());
            return;
        }

        if (command == "SUBS")
            Subscriptions[service] = (string)request["parameters"]?["keys"] ?? string.Empty;
    }
}
