// Stand-in for the SelmeRen service, on 127.0.0.1: the REST routes and the market-data stream that 034's
// SelmeRenClient calls. It keeps accounts, instruments and the trades its host publishes, and answers from them:
//   POST /auth/p/authenticate/v0/          {wmId,username,password} -> {sid,status,message,code}; a wrong login
//                                          answers without sid and with the refusal in "message".
//   GET  /quote/version                    -> {version}
//   GET  /data/lookup.json?q=&limit=       -> [SmartLookupItem] whose symbol starts with q or whose name holds it
//   GET  /data/getSymbolList.json?excode=&startsWith=&sid=  -> {results:{lookupdata:[..],symbolcount}}
//   GET  /data/getFullHistory.json?symbol=&start=&end=&sid= -> {results:{history:[{eoddata:[daily bars]}]}}
//   GET  /data/getIntervals.json?symbol=&interval=&start=&end=&sid= -> {results:{intraday:[{interval:[bars]}]}}
//   GET  /data/getHistoricTradesBySymbol.json?symbol=&startDateTime=&endDateTime=&limit=&sid=
//                                          -> {results:{tradecount,trades:{trade:[newest first]}}}
//   A REST call with an unknown sid answers {results:{error:{faultcode,faultstring}}}.
//   WS   /cache/stream/v1                  the stream stand-in's format (stubs/SelmeRenStreamer/Client.cs): login,
//                                          subscribe/unsubscribe; quotes, trades, price data and book orders pushed
//                                          to the subscribers of their type; a new quote subscriber gets the current
//                                          quote (mended: it got nothing until the next quote was published).
// Bars are computed from the published trades (UTC days; intervals of N minutes).
using System.Collections.Concurrent;
using System.Globalization;
using System.Net;
using System.Net.WebSockets;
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

namespace SelmeRenServer
{
    public sealed class SelmeRenService : IAsyncDisposable
    {
        /// <summary>A regular trade in the stream's flag bits: a trade that updates the last price and the volume.</summary>
        public const int RegularTradeFlags = 1 << 0 | 1 << 2 | 1 << 5;

        private readonly object locker = new object();
        private readonly List<(string Wmid, string Username, string Password)> accounts = new List<(string, string, string)>();
        private readonly ConcurrentDictionary<string, string> sessions = new ConcurrentDictionary<string, string>();
        private readonly List<Instrument> instruments = new List<Instrument>();
        private readonly List<Trade> trades = new List<Trade>();
        private readonly List<StreamClient> streams = new List<StreamClient>();
        private readonly ConcurrentDictionary<string, JObject> quotes = new ConcurrentDictionary<string, JObject>();
        private long nextTradeId;
        private WebApplication app;

        public int Port { get; private set; }

        /// <summary>The address to set as SelmeRenClient.BaseUri.</summary>
        public string BaseUri => $"http://127.0.0.1:{Port}";

        private sealed record Instrument(string Symbol, string Exchange, string Name, string InstrumentType);

        private sealed record Trade(string Symbol, long Id, DateTime Time, double Price, double Size);

        private sealed class StreamClient
        {
            public WebSocket Socket;
            public readonly SemaphoreSlim SendLock = new SemaphoreSlim(1, 1);
            public readonly HashSet<(string Symbol, string Type)> Subscriptions = new HashSet<(string, string)>();
            public bool LoggedIn;
        }

        public static async Task<SelmeRenService> StartAsync(int port = 0)
        {
            var server = new SelmeRenService();
            var builder = WebApplication.CreateSlimBuilder();
            builder.Logging.ClearProviders();
            builder.WebHost.ConfigureKestrel(k => k.Listen(IPAddress.Loopback, port));
            server.app = builder.Build();
            server.app.UseWebSockets();
            server.app.MapPost("/auth/p/authenticate/v0/", (Func<HttpContext, Task<IResult>>)server.AuthenticateAsync);
            server.app.MapGet("/quote/version", () => Json(new JObject { ["version"] = "1" }));
            server.app.MapGet("/data/lookup.json", server.Lookup);
            server.app.MapGet("/data/getSymbolList.json", server.SymbolList);
            server.app.MapGet("/data/getFullHistory.json", server.FullHistory);
            server.app.MapGet("/data/getIntervals.json", server.Intervals);
            server.app.MapGet("/data/getHistoricTradesBySymbol.json", server.HistoricTrades);
            server.app.Map("/cache/stream/v1", server.StreamAsync);
            await server.app.StartAsync();
            var address = server.app.Services.GetRequiredService<IServer>().Features.Get<IServerAddressesFeature>().Addresses.First();
            server.Port = new Uri(address).Port;
            return server;
        }

        public void AddAccount(string wmid, string username, string password)
        {
            lock (locker)
                accounts.Add((wmid, username, password));
        }

        public void AddInstrument(string symbol, string exchange, string name, string instrumentType)
        {
            lock (locker)
                instruments.Add(new Instrument(symbol, exchange, name, instrumentType));
        }

        /// <summary>A trade: kept for the history routes and streamed to the trade (and price data) subscribers.</summary>
        public void PublishTrade(string symbol, double price, double size, DateTime utcTime)
        {
            Trade trade;
            List<Trade> day;
            lock (locker)
            {
                trade = new Trade(symbol, ++nextTradeId, utcTime, price, size);
                trades.Add(trade);
                day = trades.Where(t => t.Symbol == symbol && t.Time.Date == utcTime.Date).OrderBy(t => t.Time).ToList();
            }
            var timestamp = new DateTimeOffset(DateTime.SpecifyKind(utcTime, DateTimeKind.Utc)).ToUnixTimeMilliseconds();
            Broadcast(symbol, "MSG_TYPE_TRADE", new JObject
            {
                ["type"] = "trade",
                ["symbol"] = symbol,
                ["timestamp"] = timestamp,
                ["price"] = price,
                ["size"] = size,
                ["flags"] = RegularTradeFlags,
                ["accumulatedVolume"] = day.Sum(t => t.Size),
                ["rangeIndicator"] = "NotSet"
            });
            Broadcast(symbol, "MSG_TYPE_PRICE_DATA", new JObject
            {
                ["type"] = "pricedata",
                ["symbol"] = symbol,
                ["timestamp"] = timestamp,
                ["open"] = day[0].Price,
                ["high"] = day.Max(t => t.Price),
                ["low"] = day.Min(t => t.Price),
                ["last"] = price,
                ["accumulatedVolume"] = day.Sum(t => t.Size),
                ["tradeCount"] = day.Count
            });
        }

        /// <summary>A best bid and ask, kept as the symbol's current quote and streamed to the quote subscribers.</summary>
        public void PublishQuote(string symbol, double bid, double bidSize, double ask, double askSize, DateTime utcTime)
        {
            Broadcast(symbol, "MSG_TYPE_QUOTE", quotes[symbol] = new JObject
            {
                ["type"] = "quote",
                ["symbol"] = symbol,
                ["timestamp"] = new DateTimeOffset(DateTime.SpecifyKind(utcTime, DateTimeKind.Utc)).ToUnixTimeMilliseconds(),
                ["bidPrice"] = bid,
                ["bidSize"] = bidSize,
                ["askPrice"] = ask,
                ["askSize"] = askSize
            });
        }

        /// <summary>Waits until a stream subscribed the symbol's data of that type (e.g. "MSG_TYPE_TRADE").</summary>
        public bool WaitSubscribed(string symbol, string type, TimeSpan timeout)
        {
            var end = DateTime.UtcNow + timeout;
            lock (locker)
            {
                while (!streams.Any(s => s.Subscriptions.Contains((symbol, type))))
                {
                    var left = end - DateTime.UtcNow;
                    if (left <= TimeSpan.Zero)
                        return false;
                    Monitor.Wait(locker, left);
                }
                return true;
            }
        }

        public async ValueTask DisposeAsync()
        {
            if (app != null)
            {
                await app.StopAsync();
                await app.DisposeAsync();
            }
        }

        private async Task<IResult> AuthenticateAsync(HttpContext context)
        {
            var body = JObject.Parse(await new StreamReader(context.Request.Body).ReadToEndAsync());
            if (!IsAccount((string)body["wmId"], (string)body["username"], (string)body["password"]))
                return Json(JObject.FromObject(new { code = new { value = 401, name = "UNAUTHORIZED" }, status = "FAILED", message = "Invalid username or password" }));

            var sid = Guid.NewGuid().ToString("N");
            sessions[sid] = (string)body["wmId"];
            return Json(JObject.FromObject(new { code = new { value = 0, name = "OK" }, status = "OK", message = "Authenticated", sid }));
        }

        private IResult Lookup(HttpContext context)
        {
            var q = context.Request.Query["q"].ToString();
            var limit = int.TryParse(context.Request.Query["limit"], out var l) ? l : 1000;
            lock (locker)
            {
                return Json(JArray.FromObject(instruments
                    .Where(i => i.Symbol.StartsWith(q, StringComparison.OrdinalIgnoreCase) || i.Name.Contains(q, StringComparison.OrdinalIgnoreCase))
                    .Take(limit)
                    .Select(i => new { symbol = i.Symbol, name = i.Name, exchange = i.Exchange, exchangeShortName = i.Exchange, exchangeCode = i.Exchange, symbolType = i.InstrumentType })
                    .ToList()));
            }
        }

        private IResult SymbolList(HttpContext context)
        {
            if (!TrySession(context, out var fault))
                return fault;
            var exchange = context.Request.Query["excode"].ToString();
            var startsWith = context.Request.Query["startsWith"].ToString();
            lock (locker)
            {
                var items = instruments
                    .Where(i => i.Exchange == exchange && i.Symbol.StartsWith(startsWith, StringComparison.OrdinalIgnoreCase))
                    .Select(LookupItem)
                    .ToList();
                return Results.Content(new JObject { ["results"] = new JObject { ["lookupdata"] = new JArray(items), ["symbolcount"] = items.Count } }.ToString(Formatting.None), "application/json");
            }
        }

        private IResult FullHistory(HttpContext context)
        {
            if (!TrySession(context, out var fault))
                return fault;
            var symbol = context.Request.Query["symbol"].ToString();
            var bars = Bars(symbol, ParseDate(context.Request.Query["start"]), ParseDate(context.Request.Query["end"]).AddDays(1), t => t.Date, "date");
            return Results.Content(new JObject { ["results"] = new JObject { ["history"] = new JArray(HistoryItem(symbol, "eoddata", bars)), ["symbolcount"] = 1 } }.ToString(Formatting.None), "application/json");
        }

        private IResult Intervals(HttpContext context)
        {
            if (!TrySession(context, out var fault))
                return fault;
            var symbol = context.Request.Query["symbol"].ToString();
            var minutes = Math.Max(1, int.Parse(context.Request.Query["interval"]));
            var bars = Bars(symbol, ParseDate(context.Request.Query["start"]), ParseDate(context.Request.Query["end"]).AddDays(1),
                t => t.Date.AddMinutes((int)t.TimeOfDay.TotalMinutes / minutes * minutes), "startdatetime");
            return Results.Content(new JObject { ["results"] = new JObject { ["intraday"] = new JArray(HistoryItem(symbol, "interval", bars)), ["symbolcount"] = 1 } }.ToString(Formatting.None), "application/json");
        }

        private IResult HistoricTrades(HttpContext context)
        {
            if (!TrySession(context, out var fault))
                return fault;
            var symbol = context.Request.Query["symbol"].ToString();
            var start = DateTime.Parse(context.Request.Query["startDateTime"], CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal | DateTimeStyles.AssumeUniversal);
            var end = DateTime.Parse(context.Request.Query["endDateTime"], CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal | DateTimeStyles.AssumeUniversal);
            var limit = int.TryParse(context.Request.Query["limit"], out var l) ? l : 50000;
            List<Trade> page;
            lock (locker)
                page = trades.Where(t => t.Symbol == symbol && t.Time >= start && t.Time <= end).OrderBy(t => t.Time).Take(limit).ToList();
            page.Reverse();
            var items = page.Select(t => new JObject { ["datetime"] = t.Time, ["tradeid"] = t.Id, ["price"] = t.Price, ["volume"] = t.Size });
            return Results.Content(new JObject
            {
                ["results"] = new JObject
                {
                    ["tradecount"] = page.Count,
                    ["trades"] = new JObject { ["symbolstring"] = symbol, ["trade"] = new JArray(items) }
                }
            }.ToString(Formatting.None, new Newtonsoft.Json.Converters.IsoDateTimeConverter()), "application/json");
        }

        private async Task StreamAsync(HttpContext context)
        {
            if (!context.WebSockets.IsWebSocketRequest)
            {
                context.Response.StatusCode = 400;
                return;
            }
            var client = new StreamClient { Socket = await context.WebSockets.AcceptWebSocketAsync() };
            lock (locker)
                streams.Add(client);
            try
            {
                string text;
                while ((text = await ReceiveAsync(client.Socket)) != null)
                {
                    var message = JObject.Parse(text);
                    switch ((string)message["action"])
                    {
                        case "login":
                            client.LoggedIn = IsAccount((string)message["wmid"], (string)message["username"], (string)message["password"]);
                            await SendAsync(client, new JObject
                            {
                                ["type"] = "ctrl",
                                ["code"] = "login",
                                ["status"] = client.LoggedIn ? "ok" : "failed",
                                ["message"] = client.LoggedIn ? "Logged in" : "Invalid username or password"
                            });
                            break;
                        case "subscribe":
                        case "unsubscribe":
                            if (!client.LoggedIn)
                                break;
                            var current = new List<JObject>();
                            lock (locker)
                            {
                                foreach (var symbol in message["symbols"].Values<string>())
                                    foreach (var type in message["types"].Values<string>())
                                    {
                                        if ((string)message["action"] == "subscribe")
                                        {
                                            // a new quote subscriber gets the symbol's current quote
                                            if (client.Subscriptions.Add((symbol, type)) && type == "MSG_TYPE_QUOTE" && quotes.TryGetValue(symbol, out var quote))
                                                current.Add(quote);
                                        }
                                        else
                                            client.Subscriptions.Remove((symbol, type));
                                    }
                                Monitor.PulseAll(locker);
                            }
                            foreach (var quote in current)
                                await SendAsync(client, quote);
                            break;
                    }
                }
            }
            catch (Exception)
            {
                // the client went away
            }
            finally
            {
                lock (locker)
                    streams.Remove(client);
            }
        }

        private static IResult Json(JToken body) => Results.Content(body.ToString(Formatting.None), "application/json");

        private bool IsAccount(string wmid, string username, string password)
        {
            lock (locker)
                return accounts.Any(a => a.Wmid == wmid && a.Username == username && a.Password == password);
        }

        private bool TrySession(HttpContext context, out IResult fault)
        {
            var sid = context.Request.Query["sid"].ToString();
            if (sessions.TryGetValue(sid, out var wmid) && wmid == context.Request.Query["webmasterId"].ToString())
            {
                fault = null;
                return true;
            }
            fault = Results.Content(new JObject { ["results"] = new JObject { ["error"] = new JObject { ["faultcode"] = "InvalidSession", ["faultstring"] = "The session is not valid" } } }.ToString(Formatting.None), "application/json");
            return false;
        }

        private static DateTime ParseDate(string text) => DateTime.ParseExact(text, "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal | DateTimeStyles.AssumeUniversal);

        private List<JObject> Bars(string symbol, DateTime from, DateTime to, Func<DateTime, DateTime> barStart, string timeName)
        {
            lock (locker)
            {
                return trades.Where(t => t.Symbol == symbol && t.Time >= from && t.Time < to)
                    .OrderBy(t => t.Time)
                    .GroupBy(t => barStart(t.Time))
                    .Select(g => new JObject
                    {
                        [timeName] = DateTime.SpecifyKind(g.Key, DateTimeKind.Utc).ToString("yyyy-MM-ddTHH:mm:ssZ", CultureInfo.InvariantCulture),
                        ["open"] = g.First().Price,
                        ["high"] = g.Max(t => t.Price),
                        ["low"] = g.Min(t => t.Price),
                        ["close"] = g.Last().Price,
                        ["sharevolume"] = g.Sum(t => t.Size),
                        ["totaltrades"] = g.Count()
                    })
                    .ToList();
            }
        }

        private JObject HistoryItem(string symbol, string barsName, List<JObject> bars)
        {
            Instrument instrument;
            lock (locker)
                instrument = instruments.FirstOrDefault(i => i.Symbol == symbol);
            var item = new JObject { ["symbolstring"] = symbol, [barsName] = new JArray(bars) };
            if (instrument != null)
                item["key"] = new JObject { ["symbol"] = symbol, ["exchange"] = instrument.Exchange };
            return item;
        }

        private static JObject LookupItem(Instrument i) => new JObject
        {
            ["symbolstring"] = i.Symbol,
            ["key"] = new JObject { ["symbol"] = i.Symbol, ["exchange"] = i.Exchange, ["exShName"] = i.Exchange },
            ["equityinfo"] = new JObject { ["instrumenttype"] = i.InstrumentType, ["longname"] = i.Name, ["shortname"] = i.Symbol }
        };

        private void Broadcast(string symbol, string type, JObject message)
        {
            List<StreamClient> targets;
            lock (locker)
                targets = streams.Where(s => s.LoggedIn && s.Subscriptions.Contains((symbol, type))).ToList();
            foreach (var client in targets)
                SendAsync(client, message).GetAwaiter().GetResult();
        }

        private static async Task SendAsync(StreamClient client, JObject message)
        {
            var bytes = Encoding.UTF8.GetBytes(message.ToString(Formatting.None));
            await client.SendLock.WaitAsync();
            try
            {
                if (client.Socket.State == WebSocketState.Open)
                    await client.Socket.SendAsync(new ArraySegment<byte>(bytes), WebSocketMessageType.Text, true, CancellationToken.None);
            }
            catch (Exception)
            {
                // the client went away
            }
            finally
            {
                client.SendLock.Release();
            }
        }

        private static async Task<string> ReceiveAsync(WebSocket socket)
        {
            var buffer = new byte[8192];
            using var ms = new MemoryStream();
            while (true)
            {
                var result = await socket.ReceiveAsync(new ArraySegment<byte>(buffer), CancellationToken.None);
                if (result.MessageType == WebSocketMessageType.Close)
                    return null;
                ms.Write(buffer, 0, result.Count);
                if (result.EndOfMessage)
                    return Encoding.UTF8.GetString(ms.ToArray());
            }
        }
    }
}
