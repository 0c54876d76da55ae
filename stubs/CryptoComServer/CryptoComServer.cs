// Stands in for the Crypto.com exchange REST service (not reachable here): a small HttpListener on 127.0.0.1
// serving the calls 028's clients make: GET instruments, GET candles, POST private/create-order and
// private/cancel-order (HMAC-SHA256 signature over method + nonce + params checked with the account's secret).
using System.Net;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Text;
using Newtonsoft.Json.Linq;

namespace CryptoComServer;

public sealed class CryptoComServer : IDisposable
{
    private readonly HttpListener listener = new HttpListener();
    private readonly Dictionary<string, string> accounts = new() { ["key1"] = "secret1" };
    private readonly Dictionary<string, JObject> orders = new();
    private int nextOrder = 1000;

    public string Url { get; }
    public IReadOnlyDictionary<string, JObject> Orders => orders;

    public CryptoComServer()
    {
        var probe = new TcpListener(IPAddress.Loopback, 0);
        probe.Start();
        int port = ((IPEndPoint)probe.LocalEndpoint).Port;
        probe.Stop();
        Url = $"http://127.0.0.1:{port}/";
        listener.Prefixes.Add(Url);
        listener.Start();
        _ = Task.Run(Loop);
    }

    private async Task Loop()
    {
        while (listener.IsListening)
        {
            HttpListenerContext ctx;
            try { ctx = await listener.GetContextAsync(); } catch { return; }
            JObject reply;
            lock (orders) reply = Handle(ctx.Request);
            byte[] bytes = Encoding.UTF8.GetBytes(reply.ToString());
            ctx.Response.ContentType = "application/json";
            ctx.Response.OutputStream.Write(bytes);
            ctx.Response.Close();
        }
    }

    private JObject Handle(HttpListenerRequest request)
    {
        string path = request.Url!.AbsolutePath.Trim('/');
        if (path == "instruments")
            return new JObject { ["code"] = 0, ["data"] = new JArray(
                new JObject { ["id"] = "BTC_USDT", ["base"] = "BTC", ["quote"] = "USDT" },
                new JObject { ["id"] = "ETH_USDT", ["base"] = "ETH", ["quote"] = "USDT" }) };
        if (path == "candles")
        {
            long from = long.Parse(request.QueryString["from"]!), to = long.Parse(request.QueryString["to"]!);
            long step = request.QueryString["period"] switch { "1D" => 86_400_000, "1h" => 3_600_000, _ => 60_000 };
            var data = new JArray();
            for (long t = from - from % step; t < to; t += step)
            {
                double o = 100 + t / step % 10;
                data.Add(new JObject { ["t"] = t, ["o"] = o, ["h"] = o + 2, ["l"] = o - 1, ["c"] = o + 1, ["v"] = 5 });
            }
            return new JObject { ["code"] = 0, ["data"] = data };
        }
        if (request.HttpMethod != "POST")
            return Error(404, "not found");
        var body = JObject.Parse(new StreamReader(request.InputStream).ReadToEnd());
        string method = (string)body["method"]!;
        var parameters = (JObject)body["params"]!;
        if (!accounts.TryGetValue((string)body["api_key"] ?? "", out var secret))
            return Error(40101, "bad api key");
        using var hmac = new HMACSHA256(Encoding.UTF8.GetBytes(secret));
        string expected = Convert.ToHexString(hmac.ComputeHash(Encoding.UTF8.GetBytes(
            method + (long)body["nonce"]! + parameters.ToString(Newtonsoft.Json.Formatting.None)))).ToLowerInvariant();
        if (expected != (string)body["sig"])
            return Error(40102, "bad signature");
        if (method == "private/create-order")
        {
            if ((double)parameters["quantity"]! <= 0)
                return Error(308, "invalid quantity");
            string id = (nextOrder++).ToString();
            orders[id] = parameters;
            return new JObject { ["code"] = 0, ["result"] = new JObject { ["order_id"] = id } };
        }
        if (method == "private/cancel-order")
            return orders.Remove((string)parameters["order_id"] ?? "") ? new JObject { ["code"] = 0 } : Error(316, "order not found");
        return Error(404, "unknown method");
    }

    private static JObject Error(int code, string message) => new JObject { ["code"] = code, ["message"] = message };

    public void Dispose() => listener.Close();
}
