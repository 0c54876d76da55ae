// Stands in for: the QuavaBex exchange (REST and WebSocket API), for the 036 vendor's tests; built on
// stubs/ExchangeServers' LocalServer (127.0.0.1, free port). The exchange's own routes and channel names are hidden in
// the part, so these are the build's own (the ones its QuavaBexClient calls):
// REST (answers {"result":…} or {"error":…}): GET /markets (the markets added), GET /markets/{id}/trades?start_time&
// end_time (ms; the trades added in that range, newest first), GET /markets/{id}/candles?period&start_time&end_time
// (s; candles added with that period in range, newest first). Any other GET is a private one whose signing is checked:
// RBT-API-KEY must be its key and RBT-SIGNATURE "0x" + hex HMAC-SHA256 (key: the hex secret) of the SHA-256 of the
// query parameters as received (sorted by name, "name=value" joined with '&') followed by RBT-TS; 200 or 401.
// WebSocket /ws: the "{}" ping (echoed), {"id","connect":{"token"}} (accepted only with its token), {"id","subscribe"|
// "unsubscribe":{"channel"}} (for an authorised session); Publish pushes {"push":{"channel","pub"}} to subscribers.
using System.Globalization;
using System.Security.Cryptography;
using System.Text;
using System.Text.Json.Nodes;
using ExchangeServers;

namespace QuaroTroServer;

public class QuavaBexTestServer : LocalServer
{
    private const string AUTHORISED = "authorised";
    private const string CHANNELS = "channels";
    private readonly string token;
    private readonly string apiKey;
    private readonly string secretHex;
    private readonly object locker = new();
    private readonly List<JsonObject> markets = new();
    private readonly List<(string Market, long TimeUs, JsonObject Trade)> trades = new();
    private readonly List<(string Market, string Period, long TimeS, JsonObject Candle)> candles = new();

    public QuavaBexTestServer(string token, string apiKey = null, string secretHex = null)
    {
        this.token = token;
        this.apiKey = apiKey;
        this.secretHex = secretHex;
    }

    public string RestUrl => HttpUrl;
    public string StreamUrl => WsUrl("/ws");

    public void AddMarket(string id, string baseAsset, string quoteAsset, string productType, double minOrder, double minTick)
    {
        lock (locker)
            markets.Add(new JsonObject { ["id"] = id, ["base"] = baseAsset, ["quote"] = quoteAsset, ["product_type"] = productType, ["min_order"] = minOrder, ["min_tick"] = minTick });
    }

    public void AddTrade(string market, string id, DateTime time, double price, double size, string takerSide)
    {
        var us = new DateTimeOffset(time).ToUnixTimeMilliseconds() * 1000;
        lock (locker)
            trades.Add((market, us, new JsonObject { ["id"] = id, ["price"] = price, ["size"] = size, ["timestamp"] = us, ["taker_side"] = takerSide }));
    }

    public void AddCandle(string market, string period, DateTime time, double o, double h, double l, double c, double v)
    {
        var s = new DateTimeOffset(time).ToUnixTimeSeconds();
        lock (locker)
            candles.Add((market, period, s, new JsonObject { ["time"] = s, ["open"] = o, ["high"] = h, ["low"] = l, ["close"] = c, ["volume"] = v }));
    }

    private static HashSet<string> Channels(WebSocketSession session) =>
        (HashSet<string>)session.State.GetOrAdd(CHANNELS, _ => new HashSet<string>());

    /// <summary>Pushes a publication to every session subscribed to the channel; returns how many got it.</summary>
    public int Publish(string channel, JsonNode pub)
    {
        var count = 0;
        foreach (var session in Sessions)
        {
            bool subscribed;
            lock (Channels(session))
                subscribed = Channels(session).Contains(channel);
            if (!subscribed)
                continue;
            session.Send(new JsonObject { ["push"] = new JsonObject { ["channel"] = channel, ["pub"] = pub.DeepClone() } }.ToJsonString());
            count++;
        }
        return count;
    }

    private static HttpResponseData Result(JsonNode result) => new(200, new JsonObject { ["result"] = result }.ToJsonString());

    private static long Long(IReadOnlyDictionary<string, string> query, string name) =>
        query.TryGetValue(name, out var v) ? long.Parse(v, CultureInfo.InvariantCulture) : 0;

    protected override HttpResponseData OnHttp(HttpRequestData request)
    {
        var parts = request.Path.Trim('/').Split('/');
        var query = request.QueryParameters;
        if (request.Method == "GET" && parts[0] == "markets")
        {
            lock (locker)
            {
                if (parts.Length == 1)
                    return Result(new JsonArray(markets.Select(m => (JsonNode)m.DeepClone()).ToArray()));
                if (parts.Length == 3 && parts[2] == "trades")
                {
                    long from = Long(query, "start_time") * 1000, to = Long(query, "end_time") * 1000;
                    return Result(new JsonArray(trades.Where(t => t.Market == parts[1] && t.TimeUs >= from && t.TimeUs <= to)
                        .OrderByDescending(t => t.TimeUs).Select(t => (JsonNode)t.Trade.DeepClone()).ToArray()));
                }
                if (parts.Length == 3 && parts[2] == "candles")
                {
                    long from = Long(query, "start_time"), to = Long(query, "end_time");
                    query.TryGetValue("period", out var period);
                    return Result(new JsonArray(candles.Where(c => c.Market == parts[1] && c.Period == period && c.TimeS >= from && c.TimeS <= to)
                        .OrderByDescending(c => c.TimeS).Select(c => (JsonNode)c.Candle.DeepClone()).ToArray()));
                }
            }
            return new(404, "{\"error\":\"not found\"}");
        }
        if (request.Method != "GET" || apiKey == null || request.Header("RBT-API-KEY") != apiKey)
            return new(401, "{\"error\":\"unauthorized\"}");
        var toSign = string.Join("&", query.OrderBy(p => p.Key, StringComparer.Ordinal).Select(p => p.Key + "=" + p.Value))
            + request.Header("RBT-TS");
        var hash = HMACSHA256.HashData(Convert.FromHexString(secretHex), SHA256.HashData(Encoding.UTF8.GetBytes(toSign)));
        return "0x" + Convert.ToHexString(hash).ToLowerInvariant() == request.Header("RBT-SIGNATURE")
            ? Result("ok")
            : new(401, "{\"error\":\"invalid signature\"}");
    }

    protected override void OnMessage(WebSocketSession session, string text)
    {
        if (text == "{}")
        {
            session.Send("{}");
            return;
        }
        var message = JsonNode.Parse(text)!.AsObject();
        var id = (long)message["id"]!;
        if (message["connect"] is JsonObject connect)
        {
            if ((string)connect["token"] == token)
            {
                session.State[AUTHORISED] = true;
                session.Send(new JsonObject { ["id"] = id, ["connect"] = new JsonObject { ["client"] = Guid.NewGuid().ToString(), ["version"] = "1.0", ["ping"] = 25, ["pong"] = true } }.ToJsonString());
            }
            else
                session.Send(new JsonObject { ["id"] = id, ["Error"] = "invalid token" }.ToJsonString());
            return;
        }
        var subscribe = message["subscribe"] as JsonObject;
        var unsubscribe = message["unsubscribe"] as JsonObject;
        if (subscribe == null && unsubscribe == null)
            return;
        if (!session.State.ContainsKey(AUTHORISED))
        {
            session.Send(new JsonObject { ["id"] = id, ["Error"] = "unauthorized" }.ToJsonString());
            return;
        }
        lock (Channels(session))
        {
            if (subscribe != null)
                Channels(session).Add((string)subscribe["channel"]);
            else
                Channels(session).Remove((string)unsubscribe["channel"]);
        }
        session.Send(new JsonObject { ["id"] = id, [subscribe != null ? "subscribe" : "unsubscribe"] = new JsonObject() }.ToJsonString());
    }
}
