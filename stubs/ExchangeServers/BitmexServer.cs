// Stands in for: the BitMEX exchange (realtime WebSocket and the order REST endpoint) for the 071
// client's tests. /realtime answers "authKeyExpires" (the signature is checked against the
// HMAC-SHA256 of "GET/realtime" + expires with the account's secret) and "subscribe"/"unsubscribe",
// echoing the request so the client can match the reply, and pushes quote tables (a new subscriber
// first gets the held quote as a partial). POST /api/v1/order checks the api-signature header
// (HMAC-SHA256 of verb + path + expires + body) and answers with the order built from the posted
// form; a market order, or a limit order crossing the held quote, is filled at its ask (buy) or bid
// (sell). Mended: a new subscriber got no quote until the next one, a marketable order stayed New.
using System.Net;
using System.Text.Json.Nodes;

namespace ExchangeServers;

public class BitmexServer : LocalServer
{
    private const string SUBSCRIPTIONS = "subscriptions";
    private const string AUTHORISED = "authorised";

    private readonly string apiKey;
    private readonly string apiSecret;
    private int orderCounter;
    private readonly Dictionary<string, JsonObject> quotes = new();

    public BitmexServer(string apiKey, string apiSecret)
    {
        this.apiKey = apiKey;
        this.apiSecret = apiSecret;
    }

    public string RealtimeUrl => WsUrl("/realtime");

    public bool IsAuthorised(WebSocketSession session) => session.State.ContainsKey(AUTHORISED);

    public int PublishQuote(string symbol, double bidPrice, double bidSize, double askPrice, double askSize)
    {
        var topic = "quote:" + symbol;
        var quote = new JsonObject
        {
            ["timestamp"] = DateTime.UtcNow.ToString("o"),
            ["symbol"] = symbol,
            ["bidPrice"] = bidPrice,
            ["bidSize"] = bidSize,
            ["askPrice"] = askPrice,
            ["askSize"] = askSize
        };
        lock (quotes)
            quotes[symbol] = quote;
        var text = new JsonObject { ["table"] = "quote", ["action"] = "insert", ["data"] = new JsonArray(quote.DeepClone()) }.ToJsonString();

        var targets = Sessions.Where(s => Subscriptions(s).Contains(topic)).ToArray();
        foreach (var session in targets)
            session.Send(text);
        return targets.Length;
    }

    protected override void OnMessage(WebSocketSession session, string text)
    {
        var message = JsonNode.Parse(text)!.AsObject();
        var op = (string)message["op"];
        var args = message["args"]?.AsArray() ?? new JsonArray();
        var request = new JsonObject { ["op"] = op, ["args"] = args.DeepClone() };

        switch (op)
        {
            case "authKeyExpires":
            {
                var key = (string)args[0];
                var expires = args[1]!.GetValue<long>();
                var signature = (string)args[2];

                if (key != apiKey || Hmac(apiSecret, "GET/realtime" + expires) != signature)
                {
                    session.Send(new JsonObject { ["status"] = 401, ["error"] = "Signature not valid.", ["meta"] = new JsonObject(), ["request"] = request }.ToJsonString());
                    return;
                }

                if (expires < DateTimeOffset.UtcNow.ToUnixTimeSeconds())
                {
                    session.Send(new JsonObject { ["status"] = 401, ["error"] = "Signature expired.", ["meta"] = new JsonObject(), ["request"] = request }.ToJsonString());
                    return;
                }

                session.State[AUTHORISED] = true;
                session.Send(new JsonObject { ["success"] = true, ["request"] = request }.ToJsonString());
                break;
            }
            case "subscribe":
            case "unsubscribe":
                foreach (var topic in args.Select(a => (string)a))
                {
                    lock (Subscriptions(session))
                    {
                        if (op == "subscribe")
                            Subscriptions(session).Add(topic);
                        else
                            Subscriptions(session).Remove(topic);
                    }

                    // the reply goes under the quotes' lock too, so a quote published once the client has it is
                    // not also taken for the partial
                    lock (quotes)
                    {
                        session.Send(new JsonObject { ["success"] = true, [op] = topic, ["request"] = request.DeepClone() }.ToJsonString());
                        if (op == "subscribe" && topic.StartsWith("quote:") && quotes.TryGetValue(topic[6..], out var quote))
                            session.Send(new JsonObject { ["table"] = "quote", ["action"] = "partial", ["data"] = new JsonArray(quote.DeepClone()) }.ToJsonString());
                    }
                }
                break;
        }
    }

    protected override HttpResponseData OnHttp(HttpRequestData request)
    {
        if (request.Method != "POST" || request.Path != "/api/v1/order")
            return new HttpResponseData(404, "{\"error\":{\"message\":\"Not Found\",\"name\":\"HTTPError\"}}");

        var expires = request.Header("api-expires");
        var signature = request.Header("api-signature");
        var pathAndQuery = request.Path + (string.IsNullOrEmpty(request.Query) ? "" : "?" + request.Query);

        if (request.Header("api-key") != apiKey || expires == null || Hmac(apiSecret, request.Method + pathAndQuery + expires + request.Body) != signature)
            return new HttpResponseData(401, "{\"error\":{\"message\":\"Signature not valid.\",\"name\":\"HTTPError\"}}");

        var form = request.Body.Split('&', StringSplitOptions.RemoveEmptyEntries)
            .Select(p => p.Split('=', 2))
            .ToDictionary(p => p[0], p => p.Length > 1 ? WebUtility.UrlDecode(p[1]) : string.Empty);

        var qty = double.Parse(form["orderQty"], System.Globalization.CultureInfo.InvariantCulture);
        var order = new JsonObject
        {
            ["orderID"] = $"00000000-0000-0000-0000-{Interlocked.Increment(ref orderCounter):D12}",
            ["symbol"] = form.GetValueOrDefault("symbol"),
            ["side"] = form.GetValueOrDefault("side"),
            ["orderQty"] = qty,
            ["leavesQty"] = qty,
            ["ordType"] = form.GetValueOrDefault("ordType", "Limit"),
            ["ordStatus"] = "New",
            ["text"] = form.GetValueOrDefault("text"),
            ["timestamp"] = DateTime.UtcNow.ToString("o")
        };
        if (form.TryGetValue("price", out var price))
            order["price"] = double.Parse(price, System.Globalization.CultureInfo.InvariantCulture);
        lock (quotes)
        {
            if (quotes.TryGetValue((string)order["symbol"] ?? "", out var quote))
            {
                var best = (double)quote[(string)order["side"] == "Buy" ? "askPrice" : "bidPrice"];
                if ((string)order["ordType"] == "Market" || (string)order["ordType"] == "Limit" && ((string)order["side"] == "Buy" ? (double?)order["price"] >= best : (double?)order["price"] <= best))
                {
                    order["ordStatus"] = "Filled";
                    order["leavesQty"] = 0;
                    order["cumQty"] = qty;
                    order["avgPx"] = best;
                }
            }
        }

        return new HttpResponseData(200, order.ToJsonString());
    }

    private static HashSet<string> Subscriptions(WebSocketSession session) =>
        (HashSet<string>)session.State.GetOrAdd(SUBSCRIPTIONS, _ => new HashSet<string>());
}
