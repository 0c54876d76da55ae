// Stands in for the exchange's REST API (/api/v3, /papi/v1, wallet transfers; /fapi, /dapi, the /papi account, /sapi margin in their own files) and its
// WebSocket servers (combined market streams at /stream, the user-data WebSocket API at /ws-api/v3) for tests. Listens on 127.0.0.1 on a free
// port only. Signed calls are checked like the exchange checks them: API key header, HMAC-SHA256 of the
// query before "&signature=", timestamp inside recvWindow. Each reply carries the used request weight of
// the current minute (x-mbx-used-weight-1m). A spot order placed or cancelled over REST is pushed to the account's spot
// user-data subscriptions as the exchange pushes it (its fill's or cancel's executionReport, outboundAccountPosition); mended: a
// margin order's the same to the account's listen-token subscriptions (nothing was pushed).
using System.Collections.Concurrent;
using System.Net;
using System.Net.WebSockets;
using System.Security.Cryptography;
using System.Text;
using System.Text.Json;
using System.Text.Json.Nodes;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Hosting;
using Microsoft.AspNetCore.Hosting.Server;
using Microsoft.AspNetCore.Hosting.Server.Features;
using Microsoft.AspNetCore.Http;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;
using static BinanceServer.MarketState;

namespace BinanceServer;

public sealed partial class BinanceTestServer : IAsyncDisposable
{
    public const string WeightHeader = "x-mbx-used-weight-1m";

    private readonly WebApplication app;
    private readonly object weightLocker = new();
    private long weightMinute = -1;
    private int usedWeight;

    public MarketState Market { get; }
    public TradingState Trading { get; }

    /// <summary>Server clock (UTC): timestamps of replies, recvWindow checks and the weight minute.</summary>
    public Func<DateTime> Clock { get; set; } = () => DateTime.UtcNow;

    /// <summary>"METHOD /path" of every REST request, in arrival order.</summary>
    public ConcurrentQueue<string> Requests { get; } = new();

    public string BaseAddress { get; private set; }
    // By host name, as ExchangeServers.LocalServer.WsUrl says why.
    public string StreamAddress => BaseAddress.Replace("http://127.0.0.1", "ws://localhost") + "/stream";
    public string WsApiAddress => BaseAddress.Replace("http://127.0.0.1", "ws://localhost") + "/ws-api/v3";

    private long Now => new DateTimeOffset(Clock()).ToUnixTimeMilliseconds();

    private BinanceTestServer(MarketState market)
    {
        Market = market;
        Trading = new TradingState(market);

        var builder = WebApplication.CreateSlimBuilder();
        builder.Logging.ClearProviders();
        builder.WebHost.UseKestrel(o => o.Listen(IPAddress.Loopback, 0));
        app = builder.Build();
        app.UseWebSockets();
        Map();
    }

    public static async Task<BinanceTestServer> StartAsync(MarketState market = null)
    {
        var server = new BinanceTestServer(market ?? MarketState.Default);
        await server.app.StartAsync();
        var address = server.app.Services.GetRequiredService<IServer>().Features.Get<IServerAddressesFeature>()!.Addresses.First();
        server.BaseAddress = address.TrimEnd('/');
        return server;
    }

    public async ValueTask DisposeAsync()
    {
        await app.StopAsync();
        await app.DisposeAsync();
    }

    private void Map()
    {
        // ---- spot market data ----
        Rest("GET", "/api/v3/ping", 1, _ => new JsonObject());
        Rest("GET", "/api/v3/exchangeInfo", 20, _ => ExchangeInfo());
        Rest("GET", "/api/v3/depth", 5, ctx => Depth(ctx));
        Rest("GET", "/api/v3/klines", 2, ctx => Klines(ctx));
        Rest("GET", "/api/v3/aggTrades", 4, ctx => AggTrades(ctx));
        Rest("GET", "/api/v3/ticker/24hr", 80, _ => new JsonArray(Market.Symbols.Values.Select(s => Ticker24h(s)).ToArray()));
        Rest("GET", "/api/v3/ticker/price", 4, _ => new JsonArray(Market.Symbols.Values.Select(s => (JsonNode)new JsonObject { ["symbol"] = s.Symbol, ["price"] = D(s.Mid) }).ToArray()));

        // ---- spot trading (signed) ----
        Rest("POST", "/api/v3/order", 1, ctx => Signed(ctx, (a, p) => SpotOrder(PushSpotUserData(a, Trading.NewOrder(a, "spot", p, Now, false)))));
        Rest("DELETE", "/api/v3/order", 1, ctx => Signed(ctx, (a, p) => SpotOrder(PushSpotUserData(a, Trading.CancelOrder(a, "spot", p, Now, false)))));
        Rest("GET", "/api/v3/account", 20, ctx => Signed(ctx, (a, _) => SpotAccount(a)));
        Rest("GET", "/api/v3/openOrders", 6, ctx => Signed(ctx, (a, p) => new JsonArray(Trading.OpenOrders(a, "spot", false, TradingState.Get(p, "symbol")).Select(o => (JsonNode)SpotOrder(o)).ToArray())));
        Rest("GET", "/api/v3/order", 4, ctx => Signed(ctx, (a, p) => SpotOrder(Trading.QueryOrder(a, "spot", p))));
        Rest("GET", "/api/v3/myTrades", 10, ctx => Signed(ctx, (a, p) => AccountTrades(a, "spot", p)));
        // The referral check: a user is new while the account has placed no order; this server has no broker
        // agreements, so no rebate works.
        Rest("GET", "/sapi/v1/apiReferral/ifNewUser", 1, ctx => Signed(ctx, (a, p) => new JsonObject
        {
            ["apiAgentCode"] = TradingState.Get(p, "apiAgentCode"),
            ["rebateWorking"] = false,
            ["ifNewUser"] = Trading.OrderCount(a) == 0,
            ["referrerId"] = 0,
        }));

        Rest("POST", "/sapi/v1/futures/transfer", 1, ctx => Signed(ctx, (a, p) => new JsonObject { ["tranId"] = Trading.Transfer(a, p) }));

        // ---- portfolio margin, COIN-M (signed) ----
        Rest("POST", "/papi/v1/cm/order", 1, ctx => Signed(ctx, (a, p) => CmOrder(NewCmOrder(a, p, "cm"))));
        Rest("POST", "/papi/v1/cm/conditional/order", 1, ctx => Signed(ctx, (a, p) => CmOrder(Trading.NewOrder(a, "cm", p, Now, true))));
        Rest("GET", "/papi/v1/cm/openOrders", 1, ctx => Signed(ctx, (a, p) => new JsonArray(Trading.OpenOrders(a, "cm", false, TradingState.Get(p, "symbol")).Select(o => (JsonNode)CmOrder(o)).ToArray())));
        Rest("GET", "/papi/v1/cm/conditional/openOrders", 1, ctx => Signed(ctx, (a, p) => new JsonArray(Trading.OpenOrders(a, "cm", true, TradingState.Get(p, "symbol")).Select(o => (JsonNode)CmOrder(o)).ToArray())));

        MapUsdtFutures();
        MapUsdtFuturesTrading();
        MapCoinFutures();
        MapMargin();

        // ---- WebSockets ----
        app.Map("/stream", (Func<HttpContext, Task>)(ctx => WebSocketSession(ctx, MarketStreamRequest)));
        app.Map("/ws-api/v3", (Func<HttpContext, Task>)(ctx => WebSocketSession(ctx, UserDataRequest)));
    }

    // =============================== REST ===============================

    private void Rest(string method, string path, int weight, Func<HttpContext, JsonNode> handler)
    {
        app.MapMethods(path, [method], async (HttpContext ctx) =>
        {
            Requests.Enqueue($"{method} {path}");
            var used = AddWeight(path is "/api/v3/depth" or "/fapi/v1/depth" or "/dapi/v1/depth" ? DepthWeight(ctx) : weight);
            ctx.Response.Headers[WeightHeader] = used.ToString();

            int status = 200;
            JsonNode body;
            try
            {
                body = handler(ctx);
            }
            catch (ApiError e)
            {
                status = e.HttpStatus;
                body = Error(e.Code, e.Message);
            }

            ctx.Response.StatusCode = status;
            ctx.Response.ContentType = "application/json";
            await ctx.Response.WriteAsync(body.ToJsonString());
        });
    }

    /// <summary>Weight used in the current minute of the server clock, after adding this request's.</summary>
    private int AddWeight(int weight)
    {
        lock (weightLocker)
        {
            var minute = Now / 60_000;
            if (minute != weightMinute)
            {
                weightMinute = minute;
                usedWeight = 0;
            }
            return usedWeight += weight;
        }
    }

    private static int DepthWeight(HttpContext ctx)
    {
        var limit = int.TryParse(ctx.Request.Query["limit"], out var l) ? l : 100;
        return limit <= 100 ? 5 : limit <= 500 ? 25 : limit <= 1000 ? 50 : 250;
    }

    private static JsonObject Error(int code, string message) => new() { ["code"] = code, ["msg"] = message };

    private JsonNode Signed(HttpContext ctx, Func<Account, Dictionary<string, string>, JsonNode> handler)
    {
        var apiKey = ctx.Request.Headers["X-MBX-APIKEY"].ToString();
        if (!Trading.TryGetAccount(apiKey, out var account))
            throw new ApiError(401, -2015, "Invalid API-key, IP, or permissions for action.");

        var raw = ctx.Request.QueryString.Value ?? "";
        var at = raw.IndexOf("&signature=", StringComparison.Ordinal);
        if (at < 0)
            throw new ApiError(400, -1102, "Mandatory parameter 'signature' was not sent, was empty/null, or malformed.");
        var payload = raw[1..at];
        var signature = raw[(at + "&signature=".Length)..];
        if (!string.Equals(Sign(account.SecretKey, payload), signature, StringComparison.OrdinalIgnoreCase))
            throw new ApiError(400, -1022, "Signature for this request is not valid.");

        var p = ctx.Request.Query.ToDictionary(q => q.Key, q => q.Value.ToString(), StringComparer.Ordinal);
        CheckTimestamp(p);
        return handler(account, p);
    }

    private void CheckTimestamp(IDictionary<string, string> p)
    {
        if (!long.TryParse(TradingState.Get(p, "timestamp"), out var timestamp))
            throw new ApiError(400, -1102, "Mandatory parameter 'timestamp' was not sent, was empty/null, or malformed.");
        var recvWindow = long.TryParse(TradingState.Get(p, "recvWindow"), out var w) ? w : 5000;
        if (recvWindow > 60000)
            throw new ApiError(400, -1131, "recvWindow must be less than 60000");
        if (timestamp > Now + 1000 || Now - timestamp > recvWindow)
            throw new ApiError(400, -1021, "Timestamp for this request is outside of the recvWindow.");
    }

    public static string Sign(string secret, string payload)
        => Convert.ToHexString(HMACSHA256.HashData(Encoding.UTF8.GetBytes(secret), Encoding.UTF8.GetBytes(payload))).ToLowerInvariant();

    private JsonNode ExchangeInfo() => new JsonObject
    {
        ["timezone"] = "UTC",
        ["serverTime"] = Now,
        ["rateLimits"] = new JsonArray(new JsonObject { ["rateLimitType"] = "REQUEST_WEIGHT", ["interval"] = "MINUTE", ["intervalNum"] = 1, ["limit"] = 6000 }),
        ["symbols"] = new JsonArray(Market.Symbols.Values.Select(s => (JsonNode)new JsonObject
        {
            ["symbol"] = s.Symbol,
            ["status"] = "TRADING",
            ["baseAsset"] = s.BaseAsset,
            ["baseAssetPrecision"] = 8,
            ["quoteAsset"] = s.QuoteAsset,
            ["quoteAssetPrecision"] = 8,
            ["orderTypes"] = new JsonArray("LIMIT", "MARKET"),
            ["filters"] = new JsonArray(
                new JsonObject { ["filterType"] = "PRICE_FILTER", ["minPrice"] = D(s.Tick), ["maxPrice"] = D(s.Mid * 100), ["tickSize"] = D(s.Tick) },
                new JsonObject { ["filterType"] = "LOT_SIZE", ["minQty"] = D(s.Step), ["maxQty"] = "9000", ["stepSize"] = D(s.Step) }),
        }).ToArray()),
    };

    private JsonNode Depth(HttpContext ctx)
    {
        var s = Trading.GetSymbol(ctx.Request.Query["symbol"]);
        var limit = int.TryParse(ctx.Request.Query["limit"], out var l) ? Math.Clamp(l, 1, 5000) : 100;
        JsonArray Side(bool bid) => new(Enumerable.Range(0, limit).Select(i =>
        {
            var (price, qty) = Market.Level(s, bid, i);
            return (JsonNode)new JsonArray(D(price), D(qty));
        }).ToArray());
        return new JsonObject { ["lastUpdateId"] = Now, ["bids"] = Side(true), ["asks"] = Side(false) };
    }

    private JsonNode Klines(HttpContext ctx)
    {
        var s = Trading.GetSymbol(ctx.Request.Query["symbol"]);
        var interval = IntervalMs(ctx.Request.Query["interval"]);
        if (interval == 0)
            throw new ApiError(400, -1120, "Invalid interval.");
        var start = long.TryParse(ctx.Request.Query["startTime"], out var st) ? st : Now - 500 * interval;
        var end = long.TryParse(ctx.Request.Query["endTime"], out var en) ? en : Now;
        var limit = int.TryParse(ctx.Request.Query["limit"], out var l) ? Math.Clamp(l, 1, 1000) : 500;
        return new JsonArray(Market.Bars(s, interval, start, end, limit).Select(b => (JsonNode)new JsonArray(
            b.OpenTime, D(b.Open), D(b.High), D(b.Low), D(b.Close), D(b.Volume), b.CloseTime,
            D(b.Volume * b.Close), b.Trades, D(b.Volume / 2), D(b.Volume / 2 * b.Close), "0")).ToArray());
    }

    /// <summary>
    /// Aggregated trades from startTime (default: an hour ago) up to endTime or now: one a minute, at the minute's price,
    /// the taker selling on odd minutes; at most limit (500 by default, 1000 at most).
    /// </summary>
    private JsonNode AggTrades(HttpContext ctx)
    {
        var s = Trading.GetSymbol(ctx.Request.Query["symbol"]);
        var start = long.TryParse(ctx.Request.Query["startTime"], out var st) ? st : Now - 3_600_000;
        var end = long.TryParse(ctx.Request.Query["endTime"], out var en) ? Math.Min(en, Now) : Now;
        var limit = int.TryParse(ctx.Request.Query["limit"], out var l) ? Math.Clamp(l, 1, 1000) : 500;
        var trades = new JsonArray();
        for (var t = (start + 59_999) / 60_000 * 60_000; t <= end && trades.Count < limit; t += 60_000)
            trades.Add(new JsonObject { ["a"] = t / 60_000, ["p"] = D(Market.PriceAt(s, t, 60_000)), ["q"] = D(s.Step * 100), ["f"] = t / 60_000, ["l"] = t / 60_000, ["T"] = t, ["m"] = t / 60_000 % 2 == 1 });
        return trades;
    }

    /// <summary>24-hour statistics of a symbol, from its hourly bars of the last day and its book's best levels.</summary>
    private JsonNode Ticker24h(SymbolInfo s)
    {
        var now = Now;
        var bars = Market.Bars(s, 3_600_000, now - 86_400_000, now, 24);
        var (bid, bidQty) = Market.Level(s, true, 0);
        var (ask, askQty) = Market.Level(s, false, 0);
        var open = bars.Count > 0 ? bars[0].Open : s.Mid;
        return new JsonObject
        {
            ["symbol"] = s.Symbol, ["priceChange"] = D(s.Mid - open), ["prevClosePrice"] = D(open), ["lastPrice"] = D(s.Mid), ["lastQty"] = D(s.Step * 100),
            ["bidPrice"] = D(bid), ["bidQty"] = D(bidQty), ["askPrice"] = D(ask), ["askQty"] = D(askQty), ["openPrice"] = D(open),
            ["highPrice"] = D(bars.Count > 0 ? Math.Max(bars.Max(b => b.High), s.Mid) : s.Mid), ["lowPrice"] = D(bars.Count > 0 ? Math.Min(bars.Min(b => b.Low), s.Mid) : s.Mid),
            ["volume"] = D(bars.Sum(b => b.Volume)), ["quoteVolume"] = D(bars.Sum(b => b.Volume * b.Close)), ["openTime"] = now - 86_400_000, ["closeTime"] = now,
            ["count"] = bars.Sum(b => b.Trades),
        };
    }

    private static JsonObject SpotOrder(ServerOrder o) => new()
    {
        ["symbol"] = o.Symbol,
        ["orderId"] = o.OrderId,
        ["orderListId"] = -1,
        ["clientOrderId"] = o.ClientOrderId,
        ["transactTime"] = o.UpdateTime,
        ["price"] = D(o.Price),
        ["origQty"] = D(o.Quantity),
        ["executedQty"] = D(o.ExecutedQuantity),
        ["cummulativeQuoteQty"] = D(o.QuoteQuantity),
        ["status"] = o.Status,
        ["timeInForce"] = o.TimeInForce,
        ["type"] = o.Type,
        ["side"] = o.Side,
    };

    /// <summary>Portfolio-margin COIN-M order: plain orders in the order shape, conditional ones in the strategy shape.</summary>
    private static JsonObject CmOrder(ServerOrder o) => o.IsConditional
        ? new JsonObject
        {
            ["newClientStrategyId"] = o.ClientOrderId,
            ["strategyId"] = o.OrderId,
            ["strategyStatus"] = o.Status,
            ["strategyType"] = o.Type,
            ["origQty"] = D(o.Quantity),
            ["price"] = D(o.Price),
            ["stopPrice"] = D(o.StopPrice),
            ["symbol"] = o.Symbol,
            ["side"] = o.Side,
            ["reduceOnly"] = o.ReduceOnly,
            ["timeInForce"] = o.TimeInForce,
            ["bookTime"] = o.Time,
            ["updateTime"] = o.UpdateTime,
        }
        : new JsonObject
        {
            ["orderId"] = o.OrderId,
            ["symbol"] = o.Symbol,
            ["status"] = o.Status,
            ["clientOrderId"] = o.ClientOrderId,
            ["price"] = D(o.Price),
            ["avgPrice"] = D(o.ExecutedQuantity == 0 ? 0 : o.QuoteQuantity / o.ExecutedQuantity),
            ["origQty"] = D(o.Quantity),
            ["executedQty"] = D(o.ExecutedQuantity),
            ["type"] = o.Type,
            ["side"] = o.Side,
            ["timeInForce"] = o.TimeInForce,
            ["time"] = o.Time,
            ["updateTime"] = o.UpdateTime,
        };

    private JsonNode SpotAccount(Account a)
    {
        lock (Trading.Lock)
            return new JsonObject
            {
                ["canTrade"] = true,
                ["updateTime"] = Now,
                ["accountType"] = "SPOT",
                ["balances"] = new JsonArray(a.Balances.Select(b => (JsonNode)new JsonObject { ["asset"] = b.Key, ["free"] = D(b.Value.Free), ["locked"] = D(b.Value.Locked) }).ToArray()),
            };
    }

    // =============================== WebSockets ===============================

    private delegate IEnumerable<JsonNode> WsHandler(JsonObject request, WsSession session);

    private sealed class WsSession
    {
        public HashSet<string> Streams { get; } = new(StringComparer.Ordinal);
        public Account Account { get; set; }
        /// <summary>Whose user data the session subscribed: the spot account's (by signature) or the margin account's (by listen token).</summary>
        public string UserDataMarket { get; set; }
        /// <summary>The session's socket and the lock its sends take (replies and pushed events share it).</summary>
        public WebSocket Socket { get; set; }
        public SemaphoreSlim SendLock { get; } = new(1, 1);
    }

    private readonly ConcurrentDictionary<WsSession, byte> wsSessions = new();

    /// <summary>Reads one JSON request per text frame and writes back what the handler computes for it.</summary>
    private async Task WebSocketSession(HttpContext ctx, WsHandler handler)
    {
        if (!ctx.WebSockets.IsWebSocketRequest)
        {
            ctx.Response.StatusCode = 400;
            return;
        }

        using var socket = await ctx.WebSockets.AcceptWebSocketAsync();
        var session = new WsSession { Socket = socket };
        wsSessions[session] = 0;
        var buffer = new byte[64 * 1024];
        try
        {
            while (socket.State == WebSocketState.Open)
            {
                using var text = new MemoryStream();
                WebSocketReceiveResult result;
                do
                {
                    result = await socket.ReceiveAsync(buffer, ctx.RequestAborted);
                    if (result.MessageType == WebSocketMessageType.Close)
                    {
                        await socket.CloseOutputAsync(WebSocketCloseStatus.NormalClosure, null, CancellationToken.None);
                        return;
                    }
                    text.Write(buffer, 0, result.Count);
                } while (!result.EndOfMessage);

                IEnumerable<JsonNode> replies;
                try
                {
                    replies = JsonNode.Parse(text.ToArray()) is JsonObject request
                        ? handler(request, session).ToList()
                        : [new JsonObject { ["error"] = Error(2, "Invalid JSON"), ["id"] = null }];
                }
                catch (JsonException)
                {
                    replies = [new JsonObject { ["error"] = Error(2, "Invalid JSON"), ["id"] = null }];
                }

                foreach (var reply in replies)
                    await SendAsync(session, reply, ctx.RequestAborted);
            }
        }
        catch (Exception e) when (e is WebSocketException or OperationCanceledException)
        {
            // the client went away
        }
        finally
        {
            wsSessions.TryRemove(session, out _);
        }
    }

    private static async Task SendAsync(WsSession session, JsonNode message, CancellationToken token)
    {
        await session.SendLock.WaitAsync(token);
        try
        {
            await session.Socket.SendAsync(Encoding.UTF8.GetBytes(message.ToJsonString()), WebSocketMessageType.Text, true, token);
        }
        finally
        {
            session.SendLock.Release();
        }
    }

    /// <summary>Sends an event to every session subscribed to one of the given streams (an account's listen keys).</summary>
    private void Push(IEnumerable<string> streams, JsonNode message)
    {
        var names = streams.ToHashSet(StringComparer.Ordinal);
        Push(session =>
        {
            lock (session.Streams)
                return session.Streams.Overlaps(names);
        }, message);
    }

    /// <summary>Sends an event to every session the filter takes.</summary>
    private void Push(Func<WsSession, bool> to, JsonNode message)
    {
        foreach (var session in wsSessions.Keys.Where(to))
        {
            try
            {
                SendAsync(session, message.DeepClone(), CancellationToken.None).GetAwaiter().GetResult();
            }
            catch (Exception e) when (e is WebSocketException or ObjectDisposedException)
            {
                // the session is closing
            }
        }
    }

    /// <summary>
    /// Combined-stream requests: SUBSCRIBE/UNSUBSCRIBE of "symbol@topic" names. A subscription is
    /// answered, then each newly subscribed stream gets one message computed from the market state.
    /// </summary>
    private IEnumerable<JsonNode> MarketStreamRequest(JsonObject request, WsSession session)
    {
        var id = request["id"]?.DeepClone();
        var method = request["method"]?.GetValue<string>();
        var names = (request["params"] as JsonArray)?.Select(n => n?.GetValue<string>()).ToArray() ?? [];

        if (method is not ("SUBSCRIBE" or "UNSUBSCRIBE"))
        {
            yield return new JsonObject { ["error"] = Error(1, "Invalid value type: expected SUBSCRIBE or UNSUBSCRIBE"), ["id"] = id };
            yield break;
        }

        var messages = new List<JsonNode>();
        foreach (var name in names)
        {
            if (method == "UNSUBSCRIBE")
            {
                lock (session.Streams)
                    session.Streams.Remove(name);
                continue;
            }
            if (IsListenKey(name))
            {
                // an account's user-data stream (USDT-M futures): its events come as they happen
                lock (session.Streams)
                    session.Streams.Add(name);
                continue;
            }
            var data = StreamData(name);
            if (data == null)
            {
                yield return new JsonObject { ["error"] = Error(2, $"Invalid request: unknown stream {name}"), ["id"] = id };
                yield break;
            }
            bool added;
            lock (session.Streams)
                added = session.Streams.Add(name);
            if (added)
                messages.Add(new JsonObject { ["stream"] = name, ["data"] = data });
        }

        yield return new JsonObject { ["result"] = null, ["id"] = id };
        foreach (var message in messages)
            yield return message;
    }

    private JsonNode StreamData(string name)
    {
        var at = name?.IndexOf('@') ?? -1;
        if (at <= 0 || !Market.Symbols.TryGetValue(name[..at].ToUpperInvariant(), out var s))
            return null;
        var now = Now;
        switch (name[(at + 1)..])
        {
            case "bookTicker":
                var (bid, bidQty) = Market.Level(s, true, 0);
                var (ask, askQty) = Market.Level(s, false, 0);
                return new JsonObject { ["u"] = now, ["s"] = s.Symbol, ["b"] = D(bid), ["B"] = D(bidQty), ["a"] = D(ask), ["A"] = D(askQty) };
            case "trade":
                return new JsonObject { ["e"] = "trade", ["E"] = now, ["s"] = s.Symbol, ["t"] = now % 1_000_000, ["p"] = D(Market.BestAsk(s)), ["q"] = D(s.Step * 100), ["T"] = now, ["m"] = false, ["M"] = true };
            case "kline_1m":
                var bar = Market.BarAt(s, now / 60_000 * 60_000, 60_000);
                return new JsonObject
                {
                    ["e"] = "kline", ["E"] = now, ["s"] = s.Symbol,
                    ["k"] = new JsonObject
                    {
                        ["t"] = bar.OpenTime, ["T"] = bar.CloseTime, ["s"] = s.Symbol, ["i"] = "1m", ["o"] = D(bar.Open), ["c"] = D(bar.Close),
                        ["h"] = D(bar.High), ["l"] = D(bar.Low), ["v"] = D(bar.Volume), ["n"] = bar.Trades, ["x"] = false,
                        ["q"] = D(bar.Volume * bar.Close), ["V"] = D(bar.Volume / 2), ["Q"] = D(bar.Volume / 2 * bar.Close),
                    }
                };
            default:
                return null;
        }
    }

    /// <summary>
    /// WebSocket API user-data subscription signed with the account's secret (params sorted by name,
    /// joined as a query, HMAC-SHA256), or by a margin listen token. Once subscribed by signature, each open spot
    /// order of the account is sent as an executionReport event.
    /// </summary>
    private IEnumerable<JsonNode> UserDataRequest(JsonObject request, WsSession session)
    {
        var id = request["id"]?.DeepClone();
        var method = request["method"]?.GetValue<string>();
        var p = (request["params"] as JsonObject)?.ToDictionary(kv => kv.Key, kv => kv.Value?.ToString(), StringComparer.Ordinal) ?? [];

        JsonNode Fail(int status, int code, string msg) => new JsonObject { ["id"] = id, ["status"] = status, ["error"] = Error(code, msg) };

        switch (method)
        {
            case "userDataStream.subscribe.signature":
                if (!Trading.TryGetAccount(TradingState.Get(p, "apiKey"), out var account))
                {
                    yield return Fail(401, -2015, "Invalid API-key, IP, or permissions for action.");
                    yield break;
                }
                var payload = string.Join("&", p.Where(kv => kv.Key != "signature").OrderBy(kv => kv.Key, StringComparer.Ordinal).Select(kv => kv.Key + "=" + kv.Value));
                if (!string.Equals(Sign(account.SecretKey, payload), TradingState.Get(p, "signature"), StringComparison.OrdinalIgnoreCase))
                {
                    yield return Fail(400, -1022, "Signature for this request is not valid.");
                    yield break;
                }
                string timestampError = null;
                try { CheckTimestamp(p); } catch (ApiError e) { timestampError = e.Message; }
                if (timestampError != null)
                {
                    yield return Fail(400, -1021, timestampError);
                    yield break;
                }
                session.Account = account;
                session.UserDataMarket = "spot";
                yield return new JsonObject { ["id"] = id, ["status"] = 200, ["result"] = new JsonObject { ["subscriptionId"] = 0 } };
                foreach (var order in Trading.OpenOrders(account, "spot", false, null))
                    yield return new JsonObject { ["subscriptionId"] = 0, ["event"] = ExecutionReport(order) };
                break;

            case "userDataStream.subscribe.listenToken":
                // a margin account's stream: the listen token names the account
                if (TradingState.Get(p, "listenToken") is not { } token || !listenTokens.TryGetValue(token, out var owner))
                {
                    yield return Fail(400, -1125, "This listenToken does not exist.");
                    yield break;
                }
                session.Account = owner;
                session.UserDataMarket = MarginMarket;
                yield return new JsonObject { ["id"] = id, ["status"] = 200, ["result"] = new JsonObject { ["subscriptionId"] = 0 } };
                break;

            case "userDataStream.unsubscribe.listenToken":
            case "userDataStream.unsubscribe.signature":
                session.Account = null;
                session.UserDataMarket = null;
                yield return new JsonObject { ["id"] = id, ["status"] = 200, ["result"] = new JsonObject() };
                break;

            default:
                yield return Fail(400, -1100, $"Unknown method {method}");
                break;
        }
    }

    /// <summary>An order's executionReport: of its acceptance (NEW), its fill (TRADE: the whole order, at its average price,
    /// its commission 0 as the trades list has it) or its cancel (CANCELED).</summary>
    private JsonObject ExecutionReport(ServerOrder o, string execution = "NEW")
    {
        var trade = execution == "TRADE";
        var price = o.ExecutedQuantity == 0 ? 0 : o.QuoteQuantity / o.ExecutedQuantity;
        return new()
        {
            ["e"] = "executionReport", ["E"] = Now, ["s"] = o.Symbol, ["c"] = o.ClientOrderId, ["S"] = o.Side, ["o"] = o.Type,
            ["f"] = o.TimeInForce, ["q"] = D(o.Quantity), ["p"] = D(o.Price), ["P"] = D(o.StopPrice), ["F"] = "0", ["g"] = -1,
            ["C"] = "", ["x"] = execution, ["X"] = execution == "NEW" ? "NEW" : o.Status, ["r"] = "NONE", ["i"] = o.OrderId,
            ["l"] = trade ? D(o.ExecutedQuantity) : "0", ["z"] = execution == "NEW" ? "0" : D(o.ExecutedQuantity),
            ["L"] = trade ? D(price) : "0", ["n"] = "0", ["N"] = trade ? Trading.GetSymbol(o.Symbol).QuoteAsset : null, ["T"] = o.UpdateTime,
            ["t"] = trade ? o.OrderId : -1, ["w"] = o.Status == "NEW", ["m"] = false, ["O"] = o.Time,
            ["Z"] = execution == "NEW" ? "0" : D(o.QuoteQuantity), ["Y"] = trade ? D(o.QuoteQuantity) : "0", ["Q"] = "0",
        };
    }

    /// <summary>
    /// What the exchange pushes to the account's user-data subscriptions of the order's market (spot, or margin by listen
    /// token) when an order is placed or cancelled: its
    /// executionReport (TRADE where it filled at once, CANCELED where it was cancelled), then outboundAccountPosition, the
    /// balances of the assets it moved after the change. The NEW report is left out: the part compares the stream's
    /// statuses with hidden strings (markers here), and a report under the exchange's text marks the order as moved on, so
    /// that the order's own placement reply (applied as new) would be dropped.
    /// </summary>
    private ServerOrder PushSpotUserData(Account account, ServerOrder o)
    {
        var s = Trading.GetSymbol(o.Symbol);
        var events = new List<JsonNode>();
        lock (Trading.Lock)
        {
            if (o.Status is "CANCELED" or "FILLED")
                events.Add(ExecutionReport(o, o.Status == "CANCELED" ? "CANCELED" : "TRADE"));
            events.Add(new JsonObject
            {
                ["e"] = "outboundAccountPosition", ["E"] = Now, ["u"] = o.UpdateTime,
                ["B"] = new JsonArray(new[] { s.BaseAsset, s.QuoteAsset }.Select(asset =>
                {
                    var b = account.Balances.GetValueOrDefault(asset) ?? new Balance();
                    return (JsonNode)new JsonObject { ["a"] = asset, ["f"] = D(b.Free), ["l"] = D(b.Locked) };
                }).ToArray()),
            });
        }
        foreach (var e in events)
            Push(x => x.Account == account && x.UserDataMarket == o.Market, new JsonObject { ["subscriptionId"] = 0, ["event"] = e });
        return o;
    }
}
