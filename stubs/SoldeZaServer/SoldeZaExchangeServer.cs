// Stand-in for the SoldeZa exchange server (REST + WebSocket stream), serving the calls the tests make through
// 063's SoldeZaClient, under the demo base path "/open":
//   POST /open/auth/login      {username,password}      -> {token}; the first login registers the user, later
//                                                          logins must give the same password. The token is tied
//                                                          to the X-Device-ID header sent with the login.
//   POST /open/trading/orders  (Authorization: Bearer <token>, same X-Device-ID) {type,buyingCurrency,...}
//                                                       -> the order as booked. A market order, and a limit order
//                                                          that crosses, fills at once against the pair's quotes
//                                                          (a buy at the ask, a sell at the bid): its bought/sold
//                                                          quantities and fills are set and it is closed; a resting
//                                                          limit order fills when a published tick crosses it. Each
//                                                          fill is a trade of the pair, and the filled order goes to
//                                                          its owner's streams as {"orderStatus":{..}}.
//   GET  /open/ws?[token=<deviceId>:<jwt>&]pairs=A,B    -> WebSocket; one {"tick":{..}} message per pair, whose bid
//                                                          and ask are the best prices of the open orders booked.
// SoldeZaExchangeServer.Market.cs adds the assets, market data, open orders and cancels 010's vendor calls.
// Errors answer {"message": ...} with status 400/401.
using System.Collections.Concurrent;
using System.Net;
using System.Net.WebSockets;
using System.Security.Cryptography;
using System.Text;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Hosting;
using Microsoft.AspNetCore.Hosting.Server;
using Microsoft.AspNetCore.Hosting.Server.Features;
using Microsoft.AspNetCore.Http;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace SoldeZaServer
{
    public sealed partial class SoldeZaExchangeServer : IAsyncDisposable
    {
        private const string BasePath = "/open";
        private const string Platform = "api";

        private readonly ConcurrentDictionary<string, byte[]> passwordHashes = new ConcurrentDictionary<string, byte[]>();
        private readonly ConcurrentDictionary<string, Session> sessions = new ConcurrentDictionary<string, Session>();
        private readonly List<JObject> orders = new List<JObject>();
        private long nextOrderId;
        private WebApplication app;

        public int Port { get; private set; }
        public string RestUrl => $"http://127.0.0.1:{Port}{BasePath}";
        public string WebSocketUrl => $"ws://localhost:{Port}{BasePath}/ws"; // by host name, as ExchangeServers.LocalServer.WsUrl says why

        private sealed record Session(string Username, string DeviceId);

        public static async Task<SoldeZaExchangeServer> StartAsync(int port = 0)
        {
            var server = new SoldeZaExchangeServer();
            var builder = WebApplication.CreateSlimBuilder();
            builder.Logging.ClearProviders();
            builder.WebHost.ConfigureKestrel(k => k.Listen(IPAddress.Loopback, port));
            server.app = builder.Build();
            server.app.UseWebSockets();
            server.app.MapPost(BasePath + "/auth/login", server.LoginAsync);
            server.app.MapPost(BasePath + "/trading/orders", server.SendOrderAsync);
            server.app.Map(BasePath + "/ws", server.StreamAsync);
            server.MapMarketAndAccount();
            await server.app.StartAsync();
            var address = server.app.Services.GetRequiredService<IServer>().Features.Get<IServerAddressesFeature>().Addresses.First();
            server.Port = new Uri(address).Port;
            return server;
        }

        public async ValueTask DisposeAsync()
        {
            if (app != null)
            {
                await app.StopAsync();
                await app.DisposeAsync();
            }
        }

        private async Task LoginAsync(HttpContext context)
        {
            var body = await ReadJsonAsync(context);
            var username = (string)body?["username"];
            var password = (string)body?["password"];
            if (string.IsNullOrEmpty(username) || string.IsNullOrEmpty(password))
            {
                await WriteErrorAsync(context, 400, "Username and password are required");
                return;
            }

            var hash = SHA256.HashData(Encoding.UTF8.GetBytes(username + "\n" + password));
            var stored = passwordHashes.GetOrAdd(username, hash);
            if (!CryptographicOperations.FixedTimeEquals(stored, hash))
            {
                await WriteErrorAsync(context, 401, "Invalid username or password");
                return;
            }

            var token = Convert.ToHexString(RandomNumberGenerator.GetBytes(24));
            sessions[token] = new Session(username, context.Request.Headers["X-Device-ID"].ToString());
            await WriteJsonAsync(context, 200, new JObject { ["token"] = token });
        }

        private async Task SendOrderAsync(HttpContext context)
        {
            var auth = context.Request.Headers.Authorization.ToString();
            var token = auth.StartsWith("Bearer ", StringComparison.Ordinal) ? auth.Substring(7).Trim() : null;
            if (!TryGetSession(token, context.Request.Headers["X-Device-ID"].ToString(), out var session))
            {
                await WriteErrorAsync(context, 401, "Not authorized");
                return;
            }

            var request = await ReadJsonAsync(context);
            var buying = (string)request?["buyingCurrency"];
            var selling = (string)request?["sellingCurrency"];
            var buyingQty = (double?)request?["buyingQty"];
            var sellingQty = (double?)request?["sellingQty"];
            if (string.IsNullOrEmpty(buying) || string.IsNullOrEmpty(selling) || buyingQty is not > 0 || sellingQty is not > 0)
            {
                await WriteErrorAsync(context, 400, "buyingCurrency, sellingCurrency, buyingQty and sellingQty are required");
                return;
            }

            var order = new JObject
            {
                ["orderId"] = Interlocked.Increment(ref nextOrderId).ToString(),
                ["type"] = (string)request["type"] ?? "limit",
                ["platform"] = Platform,
                ["buyingCurrency"] = buying,
                ["sellingCurrency"] = selling,
                ["buyingQty"] = buyingQty,
                ["sellingQty"] = sellingQty,
                ["boughtQty"] = 0.0,
                ["soldQty"] = 0.0,
                ["fills"] = new JArray(),
                ["owner"] = session.Username
            };
            if (request["userData"] is JObject userData)
                order["userData"] = userData.DeepClone();
            lock (orders)
                orders.Add(order);
            TryFill(order);

            var reply = (JObject)order.DeepClone();
            reply.Remove("owner");
            await WriteJsonAsync(context, 200, reply);
        }

        private async Task StreamAsync(HttpContext context)
        {
            if (!context.WebSockets.IsWebSocketRequest)
            {
                await WriteErrorAsync(context, 400, "WebSocket expected");
                return;
            }

            // token=<deviceId>:<jwt> (the device id is the part before the last colon).
            var token = context.Request.Query["token"].ToString();
            if (!string.IsNullOrEmpty(token))
            {
                var split = token.LastIndexOf(':');
                if (split < 0 || !TryGetSession(token.Substring(split + 1), token.Substring(0, split), out _))
                {
                    await WriteErrorAsync(context, 401, "Not authorized");
                    return;
                }
            }

            var pairs = context.Request.Query["pairs"].ToString().Split(',', StringSplitOptions.RemoveEmptyEntries | StringSplitOptions.TrimEntries);
            using var socket = await context.WebSockets.AcceptWebSocketAsync();
            if (!string.IsNullOrEmpty(token))
                streamOwners[socket] = sessions[token.Substring(token.LastIndexOf(':') + 1)].Username;
            streams[socket] = new SemaphoreSlim(1, 1);
            foreach (var pair in pairs)
            {
                var message = new JObject { ["tick"] = ComputeTick(pair) };
                var bytes = Encoding.UTF8.GetBytes(message.ToString(Formatting.None));
                await socket.SendAsync(bytes, WebSocketMessageType.Text, true, context.RequestAborted);
            }

            // Keeps the stream open until the client closes it.
            var buffer = new byte[1024];
            try
            {
                while (socket.State == WebSocketState.Open)
                {
                    var result = await socket.ReceiveAsync(buffer, context.RequestAborted);
                    if (result.MessageType == WebSocketMessageType.Close)
                    {
                        await socket.CloseAsync(WebSocketCloseStatus.NormalClosure, null, CancellationToken.None);
                        break;
                    }
                }
            }
            catch (Exception ex) when (ex is WebSocketException || ex is OperationCanceledException)
            {
            }
            streams.TryRemove(socket, out _);
            streamOwners.TryRemove(socket, out _);
        }

        /// <summary>
        /// A pair is product + 3-letter quote currency (BTCEUR = BTC/EUR). Bid: highest price of the orders buying
        /// the product with the quote (sellingQty / buyingQty); ask: lowest price of those selling it for the quote
        /// (buyingQty / sellingQty).
        /// </summary>
        private JObject ComputeTick(string pair)
        {
            var tick = new JObject { ["pair"] = pair, ["timestamp"] = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds() };
            if (pair.Length < 4)
                return tick;
            var product = pair[..^3];
            var quote = pair[^3..];
            double? bid = null, ask = null;
            lock (orders)
            {
                foreach (var order in orders)
                {
                    if (order["closedTime"] != null)
                        continue;
                    var buying = (string)order["buyingCurrency"];
                    var selling = (string)order["sellingCurrency"];
                    var buyingQty = (double)order["buyingQty"];
                    var sellingQty = (double)order["sellingQty"];
                    if (buying == product && selling == quote)
                        bid = Math.Max(bid ?? double.MinValue, sellingQty / buyingQty);
                    else if (buying == quote && selling == product)
                        ask = Math.Min(ask ?? double.MaxValue, buyingQty / sellingQty);
                }
            }
            if (bid != null) tick["bid"] = bid;
            if (ask != null) tick["ask"] = ask;
            return tick;
        }

        private bool TryGetSession(string token, string deviceId, out Session session)
        {
            session = null;
            return !string.IsNullOrEmpty(token) && sessions.TryGetValue(token, out session) && session.DeviceId == (deviceId ?? string.Empty);
        }

        private static async Task<JObject> ReadJsonAsync(HttpContext context)
        {
            using var reader = new StreamReader(context.Request.Body, Encoding.UTF8);
            var text = await reader.ReadToEndAsync();
            try
            {
                return string.IsNullOrWhiteSpace(text) ? null : JObject.Parse(text);
            }
            catch (JsonException)
            {
                return null;
            }
        }

        private static Task WriteErrorAsync(HttpContext context, int status, string message) =>
            WriteJsonAsync(context, status, new JObject { ["message"] = message });

        private static async Task WriteJsonAsync(HttpContext context, int status, JObject body)
        {
            context.Response.StatusCode = status;
            context.Response.ContentType = "application/json";
            await context.Response.WriteAsync(body.ToString(Formatting.None));
        }
    }
}
