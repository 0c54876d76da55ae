// Stand-in for a TAI-PAN RTD server (what the TPRAccess client library talks to), on 127.0.0.1. It keeps the master
// data and the prices its host gives it, answers the client's requests from them (search, candles computed from the
// trades, intraday ticks, market depth) and pushes new prices to the feeds that subscribed the symbol. Times on the
// wire are the server's local time (Europe/Berlin), as an RTD server in Germany sends them.
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Text.Json.Nodes;
using TPRAccess;

namespace TaiPanServer
{
    public sealed class RtdServer : IDisposable
    {
        private static readonly TimeZoneInfo ServerZone = TimeZoneInfo.FindSystemTimeZoneById("Europe/Berlin");

        private readonly object locker = new object();
        private readonly TcpListener listener;
        private readonly string password;
        private readonly Dictionary<int, TPRSymbol> symbols = new Dictionary<int, TPRSymbol>();
        private readonly Dictionary<int, List<(TPRQuoteTypes Type, TPRQuoteTick Tick)>> ticks = new Dictionary<int, List<(TPRQuoteTypes, TPRQuoteTick)>>();
        private readonly Dictionary<int, TPRMarketDepth> depths = new Dictionary<int, TPRMarketDepth>();
        private readonly Dictionary<int, TPROptionsMatrix> optionMatrices = new Dictionary<int, TPROptionsMatrix>();
        private readonly HashSet<string> sessions = new HashSet<string>();
        private readonly List<Feed> feeds = new List<Feed>();
        private readonly List<TcpClient> clients = new List<TcpClient>();
        private volatile bool stopped;

        private RtdServer(string password, int port)
        {
            this.password = password;
            listener = new TcpListener(IPAddress.Loopback, port);
        }

        /// <summary>The account the server serves (its user info); the password is what login checks.</summary>
        public TPRUserInfo UserInfo { get; } = new TPRUserInfo { Username = "rtd" };

        /// <summary>The address to connect to: "127.0.0.1:port".</summary>
        public string Address => $"127.0.0.1:{((IPEndPoint)listener.LocalEndpoint).Port}";

        public static RtdServer Start(string password, int port = 0)
        {
            var server = new RtdServer(password, port);
            server.listener.Start();
            new Thread(server.Accept) { IsBackground = true, Name = "RTD server" }.Start();
            return server;
        }

        public static DateTime ToServerTime(DateTime utc) => TimeZoneInfo.ConvertTimeFromUtc(DateTime.SpecifyKind(utc, DateTimeKind.Utc), ServerZone);

        public void AddSymbol(TPRSymbol symbol)
        {
            lock (locker)
                symbols[symbol.SymbolNo] = symbol;
        }

        public void SetOptionsMatrix(TPROptionsMatrix matrix)
        {
            lock (locker)
                optionMatrices[matrix.UnderlyingSymbolNo] = matrix;
        }

        /// <summary>
        /// A new price: kept for the charts, made the symbol's latest (a trade also moves the day's open, high, low and
        /// volume) and pushed to the feeds that subscribed the symbol.
        /// </summary>
        public void Publish(int symbolNo, TPRQuoteTypes type, double price, long volume, DateTime utcTime)
        {
            var tick = new TPRQuoteTick { Quote = price, Volume = volume, Time = ToServerTime(utcTime) };
            lock (locker)
            {
                if (!symbols.TryGetValue(symbolNo, out var symbol))
                    throw new ArgumentException($"No symbol {symbolNo}");
                if (!ticks.TryGetValue(symbolNo, out var list))
                    ticks[symbolNo] = list = new List<(TPRQuoteTypes, TPRQuoteTick)>();
                list.Add((type, tick));

                switch (type)
                {
                    case TPRQuoteTypes.TPRQuote_Trade:
                        symbol.LastTrade = tick;
                        symbol.DayOpen ??= price;
                        symbol.DayHigh = Math.Max(symbol.DayHigh ?? price, price);
                        symbol.DayLow = Math.Min(symbol.DayLow ?? price, price);
                        symbol.DayVolume = (symbol.DayVolume ?? 0) + volume;
                        break;
                    case TPRQuoteTypes.TPRQuote_Bid:
                        symbol.LastBid = tick;
                        break;
                    case TPRQuoteTypes.TPRQuote_Ask:
                        symbol.LastAsk = tick;
                        break;
                }
            }

            Push(symbolNo, new JsonObject
            {
                ["push"] = "QuoteTick",
                ["symbolNo"] = symbolNo,
                ["quoteType"] = type.ToString(),
                ["tick"] = TPRProtocol.ToNode(tick)
            });
        }

        /// <summary>A level of the order book (a volume of 0 removes the price), pushed to the subscribed feeds.</summary>
        public void PublishDepth(int symbolNo, TPRQuoteTypes side, double price, long volume, DateTime utcTime)
        {
            var tick = new TPRQuoteTick { Quote = price, Volume = volume, Time = ToServerTime(utcTime) };
            lock (locker)
            {
                if (!depths.TryGetValue(symbolNo, out var depth))
                    depths[symbolNo] = depth = new TPRMarketDepth();
                var levels = side == TPRQuoteTypes.TPRQuote_Bid ? depth.Bid : depth.Ask;
                levels.RemoveAll(l => l.Quote == price);
                if (volume > 0)
                    levels.Add(tick);
                levels.Sort((a, b) => side == TPRQuoteTypes.TPRQuote_Bid ? b.Quote.CompareTo(a.Quote) : a.Quote.CompareTo(b.Quote));
            }

            Push(symbolNo, new JsonObject
            {
                ["push"] = "MarketDepth",
                ["symbolNo"] = symbolNo,
                ["quoteType"] = side.ToString(),
                ["tick"] = TPRProtocol.ToNode(tick)
            });
        }

        /// <summary>Waits until a feed has subscribed the symbol.</summary>
        public bool WaitSubscribed(int symbolNo, TimeSpan timeout)
        {
            var end = DateTime.UtcNow + timeout;
            lock (locker)
            {
                while (!feeds.Any(f => f.Symbols.Contains(symbolNo)))
                {
                    var left = end - DateTime.UtcNow;
                    if (left <= TimeSpan.Zero)
                        return false;
                    Monitor.Wait(locker, left);
                }
                return true;
            }
        }

        public void Dispose()
        {
            stopped = true;
            listener.Stop();
            lock (locker)
            {
                foreach (var client in clients)
                    client.Dispose();
                clients.Clear();
                feeds.Clear();
            }
        }

        private void Accept()
        {
            while (!stopped)
            {
                TcpClient client;
                try
                {
                    client = listener.AcceptTcpClient();
                }
                catch (Exception)
                {
                    return;
                }
                lock (locker)
                    clients.Add(client);
                new Thread(() => Serve(client)) { IsBackground = true, Name = "RTD client" }.Start();
            }
        }

        private void Serve(TcpClient client)
        {
            Feed feed = null;
            string session = null;
            try
            {
                var stream = client.GetStream();
                var reader = new StreamReader(stream, new UTF8Encoding(false));
                var writer = new StreamWriter(stream, new UTF8Encoding(false)) { AutoFlush = true, NewLine = "\n" };
                string line;
                while ((line = reader.ReadLine()) != null)
                {
                    var request = JsonNode.Parse(line) as JsonObject;
                    var op = (string)request?["op"];

                    if (feed != null)
                    {
                        var symbolNo = request?["symbolNo"]?.GetValue<int>() ?? 0;
                        lock (locker)
                        {
                            if (op == "subscribe")
                                feed.Symbols.Add(symbolNo);
                            else if (op == "unsubscribe")
                                feed.Symbols.Remove(symbolNo);
                            Monitor.PulseAll(locker);
                        }
                        continue;
                    }

                    JsonObject reply;
                    try
                    {
                        reply = new JsonObject { ["ok"] = true };
                        switch (op)
                        {
                            case "login":
                                if ((string)request["password"] != password)
                                    throw new InvalidOperationException("Login refused: the password is not valid");
                                session = Guid.NewGuid().ToString("N");
                                lock (locker)
                                    sessions.Add(session);
                                reply["data"] = new JsonObject { ["session"] = session };
                                break;
                            case "feed":
                                lock (locker)
                                {
                                    if (!sessions.Contains((string)request["session"]))
                                        throw new InvalidOperationException("Unknown session");
                                    feed = new Feed(writer);
                                    feeds.Add(feed);
                                }
                                break;
                            default:
                                if (session == null)
                                    throw new InvalidOperationException("Not logged in");
                                reply["data"] = Answer(op, request);
                                if (op == "logout")
                                {
                                    lock (locker)
                                        sessions.Remove(session);
                                    session = null;
                                }
                                break;
                        }
                    }
                    catch (Exception ex) when (ex is InvalidOperationException or ArgumentException or KeyNotFoundException or NullReferenceException or FormatException)
                    {
                        reply = new JsonObject { ["ok"] = false, ["error"] = ex.Message };
                    }

                    if (feed != null)
                        feed.Send(reply);
                    else
                        writer.WriteLine(reply.ToJsonString());
                }
            }
            catch (Exception)
            {
                // the client went away
            }
            finally
            {
                lock (locker)
                {
                    if (feed != null)
                        feeds.Remove(feed);
                    clients.Remove(client);
                }
                client.Dispose();
            }
        }

        private JsonNode Answer(string op, JsonObject request)
        {
            lock (locker)
            {
                switch (op)
                {
                    case "logout":
                        return null;
                    case "userinfo":
                        return TPRProtocol.ToNode(UserInfo);
                    case "search":
                        return TPRProtocol.ToNode(Search(
                            TPRProtocol.FromNode<TPRSearchTypes>(request["searchType"]),
                            (string)request["pattern"] ?? string.Empty,
                            request["symbolType"]?.GetValue<long>() ?? 0,
                            request["exchange"]?.GetValue<long>() ?? 0));
                    case "candles":
                        return TPRProtocol.ToNode(Candles(
                            request["symbolNo"].GetValue<int>(),
                            request["period"].GetValue<int>(),
                            TPRProtocol.FromNode<DateTime>(request["from"])));
                    case "intraday":
                    {
                        var from = TPRProtocol.FromNode<DateTime>(request["from"]);
                        var to = TPRProtocol.FromNode<DateTime>(request["to"]);
                        var type = TPRProtocol.FromNode<TPRQuoteTypes>(request["quoteType"]);
                        return TPRProtocol.ToNode(TicksOf(request["symbolNo"].GetValue<int>())
                            .Where(t => t.Type == type && t.Tick.Time >= from && t.Tick.Time <= to)
                            .Select(t => t.Tick).ToList());
                    }
                    case "depth":
                        depths.TryGetValue(request["symbolNo"].GetValue<int>(), out var depth);
                        return TPRProtocol.ToNode(depth);
                    case "options":
                        optionMatrices.TryGetValue(request["symbolNo"].GetValue<int>(), out var matrix);
                        return TPRProtocol.ToNode(matrix);
                    default:
                        throw new InvalidOperationException($"Unknown request '{op}'");
                }
            }
        }

        private List<TPRSymbol> Search(TPRSearchTypes searchType, string pattern, long symbolType, long exchange)
        {
            return symbols.Values
                .Where(s => symbolType == TPRSecurityType.All.Id || s.SecurityType == symbolType)
                .Where(s => exchange == 0 || s.Exchange == exchange)
                .Where(s => searchType == TPRSearchTypes.SearchTypeISIN
                    ? string.Equals(s.ISIN, pattern, StringComparison.OrdinalIgnoreCase)
                    : pattern.Length == 0
                      || s.SymbolNo.ToString() == pattern
                      || (s.SymbolString ?? string.Empty).StartsWith(pattern, StringComparison.OrdinalIgnoreCase)
                      || (s.Name ?? string.Empty).Contains(pattern, StringComparison.OrdinalIgnoreCase))
                .OrderBy(s => s.SymbolNo)
                .ToList();
        }

        /// <summary>Candles of the trades from the given time on, each covering one period (minutes) of the day, a day,
        /// a week (from Monday) or a year.</summary>
        private TPRCandleList Candles(int symbolNo, int periodMinutes, DateTime from)
        {
            var result = new TPRCandleList();
            if (periodMinutes <= 0)
                return result;
            foreach (var group in TicksOf(symbolNo)
                         .Where(t => t.Type == TPRQuoteTypes.TPRQuote_Trade && t.Tick.Time >= from)
                         .OrderBy(t => t.Tick.Time)
                         .GroupBy(t => CandleStart(t.Tick.Time, periodMinutes)))
            {
                var prices = group.Select(t => t.Tick).ToList();
                result.Add(new TPRCandle
                {
                    Time = group.Key,
                    Open = prices[0].Quote,
                    High = prices.Max(p => p.Quote),
                    Low = prices.Min(p => p.Quote),
                    Close = prices[prices.Count - 1].Quote,
                    Volume = prices.Sum(p => p.Volume)
                });
            }
            return result;
        }

        private static DateTime CandleStart(DateTime time, int periodMinutes)
        {
            const int day = 1440, week = 7 * day;
            if (periodMinutes < day)
                return time.Date.AddMinutes((int)time.TimeOfDay.TotalMinutes / periodMinutes * periodMinutes);
            if (periodMinutes < week)
                return time.Date;
            if (periodMinutes < 365 * day)
                return time.Date.AddDays(-(((int)time.DayOfWeek + 6) % 7));
            return new DateTime(time.Year, 1, 1);
        }

        private List<(TPRQuoteTypes Type, TPRQuoteTick Tick)> TicksOf(int symbolNo)
            => ticks.TryGetValue(symbolNo, out var list) ? list : new List<(TPRQuoteTypes, TPRQuoteTick)>();

        private void Push(int symbolNo, JsonObject message)
        {
            List<Feed> targets;
            lock (locker)
                targets = feeds.Where(f => f.Symbols.Contains(symbolNo)).ToList();
            foreach (var feed in targets)
                feed.Send(message);
        }

        private sealed class Feed
        {
            private readonly StreamWriter writer;

            public Feed(StreamWriter writer)
            {
                this.writer = writer;
            }

            public HashSet<int> Symbols { get; } = new HashSet<int>();

            public void Send(JsonObject message)
            {
                try
                {
                    lock (writer)
                        writer.WriteLine(message.ToJsonString());
                }
                catch (Exception)
                {
                    // the feed went away; Serve removes it
                }
            }
        }
    }
}
