// Stands in for the Crypto.com exchange REST service (not reachable here): a small HttpListener on 127.0.0.1
// serving the calls 028's clients make: GET instruments, GET candles, POST private/create-order and
// private/cancel-order (HMAC-SHA256 signature over method + nonce + params checked with the account's secret).
// Orders match against the resting limit orders of their instrument (price, then time priority); the rest of a
// limit order rests in the book. The market-data WebSocket (ws://…/ws) takes subscribe/unsubscribe requests for the
// channels ticker.X, trade.X, book.X and book.X.N (N levels), sends a book/ticker snapshot on subscribe and pushes
// each change of the book, each trade and the ticker after it (the day's high, low, volume and change from its trades);
// the price channels mark.X (middle of the book), index.X (last price of the instrument X names) and funding.X
// ((mark - index) / index) are sent on subscribe and with each change of the book; it sends public/heartbeat and
// counts the answers. The instrument list carries the spot and the derivatives fields (a perpetual and a future).
// Accounts (key1, key2) trade against each other: each has a USDT balance (fees of 0.1% and realised PnL taken from
// it, resting orders reserved) and positions by instrument; a spot exchange (new CryptoComServer(spot: true)) books a fill's
// value into the USDT balance and its quantity into the product's (mended: a spot fill booked only its fee). The private calls list the account summary, open orders,
// positions, trades and order history and close a position at the market (tickers: of all traded instruments
// without an instrument name); on the socket an account authorises with
// public/auth (HMAC of method + id + key + nonce) and then gets user.order, user.trade, user.balance and
// user.positions pushes of its own orders, fills, balance and positions (mended: a partial fill pushed no balance).
using System.Net;
using System.Net.Sockets;
using System.Net.WebSockets;
using System.Security.Cryptography;
using System.Text;
using Newtonsoft.Json.Linq;

namespace CryptoComServer;

public sealed class CryptoComServer : IDisposable
{
    private readonly HttpListener listener = new HttpListener();
    private readonly Dictionary<string, string> accounts = new() { ["key1"] = "secret1", ["key2"] = "secret2" };
    private readonly Dictionary<string, JObject> orders = new();
    private readonly Dictionary<string, JObject> allOrders = new();
    private readonly List<JObject> userTrades = new();
    private readonly Dictionary<string, double> balances = new();
    private readonly Dictionary<(string owner, string instrument), (double quantity, double cost)> positions = new();
    private const double InitialBalance = 10000, FeeRate = 0.001;
    private int nextOrder = 1000, nextTrade = 1;
    private readonly Dictionary<string, double> lastPrice = new();
    private readonly Dictionary<string, (double open, double high, double low, double volume)> dayStats = new();
    private readonly List<Session> sessions = new();
    private readonly bool spot;
    private readonly Dictionary<(string owner, string currency), double> holdings = new();

    public string Url { get; }
    public string WsUrl => Url.Replace("http://127.0.0.1", "ws://localhost") + "ws"; // by host name, as ExchangeServers.LocalServer.WsUrl says why
    public int HeartbeatsAnswered;
    public IReadOnlyDictionary<string, JObject> Orders => orders;

    public CryptoComServer(bool spot = false)
    {
        this.spot = spot;
        var probe = new TcpListener(IPAddress.Loopback, 0);
        probe.Start();
        int port = ((IPEndPoint)probe.LocalEndpoint).Port;
        probe.Stop();
        Url = $"http://127.0.0.1:{port}/";
        listener.Prefixes.Add(Url);
        listener.Prefixes.Add($"http://localhost:{port}/");
        listener.Start();
        _ = Task.Run(Loop);
    }

    private async Task Loop()
    {
        while (listener.IsListening)
        {
            HttpListenerContext ctx;
            try { ctx = await listener.GetContextAsync(); } catch { return; }
            if (ctx.Request.IsWebSocketRequest)
            {
                _ = Task.Run(() => RunSession(ctx));
                continue;
            }
            JObject reply;
            lock (orders) reply = Handle(ctx.Request);
            byte[] bytes = Encoding.UTF8.GetBytes(reply.ToString());
            ctx.Response.ContentType = "application/json";
            ctx.Response.OutputStream.Write(bytes);
            ctx.Response.Close();
        }
    }

    private static JObject Instrument(string b, string q, string type) => new()
    {
        ["id"] = b + "_" + q, ["base"] = b, ["quote"] = q, ["tick_size"] = 0.01,
        ["instrument_name"] = b + "_" + q, ["base_currency"] = b, ["quote_currency"] = q, ["price_decimals"] = 2, ["quantity_decimals"] = 4,
        ["symbol"] = b + "_" + q, ["inst_type"] = type, ["display_name"] = b + "_" + q, ["base_ccy"] = b, ["quote_ccy"] = q,
        ["price_tick_size"] = 0.01, ["qty_tick_size"] = 0.0001, ["tradable"] = true, ["underlying_symbol"] = b + q,
        ["expiry_timestamp_ms"] = type == "FUTURE" ? 1_900_000_000_000 : null,
    };

    private JObject Handle(HttpListenerRequest request)
    {
        string path = request.Url!.AbsolutePath.Trim('/');
        if (path == "instruments")
            return new JObject { ["code"] = 0, ["data"] = new JArray(
                Instrument("BTC", "USDT", "PERPETUAL_SWAP"), Instrument("ETH", "USDT", "FUTURE")) };
        if (path == "tickers")
            return new JObject { ["code"] = 0, ["data"] = string.IsNullOrEmpty(request.QueryString["instrument_name"])
                ? new JArray(lastPrice.Keys.Select(Ticker)) : new JArray(Ticker(request.QueryString["instrument_name"]!)) };
        if (path == "candles")
        {
            long to = long.Parse(request.QueryString["to"]!);
            long step = request.QueryString["period"] switch { "1D" => 86_400_000, "1h" => 3_600_000, _ => 60_000 };
            // the spot client asks for a count of candles ending at "to"; like the exchange, at most 300 a call
            long from = request.QueryString["from"] is string f ? long.Parse(f) : to - Math.Min(long.Parse(request.QueryString["count"]!), 300) * step;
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
        string owner = (string)body["api_key"]!;
        long start = (long?)parameters["start_time"] ?? 0, end = (long?)parameters["end_time"] ?? long.MaxValue;
        int pageSize = (int?)parameters["page_size"] ?? 100;
        switch (method)
        {
            case "private/create-order":
                if ((double)parameters["quantity"]! <= 0)
                    return Error(308, "invalid quantity");
                return Ok(new JObject { ["order_id"] = Place(owner, parameters) });
            case "private/cancel-order":
                if (!orders.TryGetValue((string)parameters["order_id"] ?? "", out var cancelled) || (string)cancelled["owner"] != owner)
                    return Error(316, "order not found");
                orders.Remove((string)cancelled["order_id"]!);
                Close(cancelled, "CANCELED");
                PublishBook((string)cancelled["instrument_name"]!);
                return Ok(new JObject { ["order_id"] = cancelled["order_id"] });
            case "private/close-position":
                string instrument = (string)parameters["instrument_name"]!;
                if (!positions.TryGetValue((owner, instrument), out var position) || position.quantity == 0)
                    return Error(315, "no position");
                return Ok(new JObject { ["order_id"] = Place(owner, new JObject { ["instrument_name"] = instrument,
                    ["side"] = position.quantity > 0 ? "SELL" : "BUY", ["type"] = "MARKET", ["quantity"] = Math.Abs(position.quantity) }) });
            case "private/get-account-summary":
                return Ok(new JObject { ["accounts"] = new JArray(Balance(owner)) });
            case "private/get-open-orders":
                return Ok(new JObject { ["order_list"] = new JArray(orders.Values.Where(o => (string)o["owner"] == owner).Select(View)) });
            case "private/get-positions":
                return Ok(new JObject { ["data"] = new JArray(Positions(owner)) });
            case "private/get-trades":
                return Ok(new JObject { ["trade_list"] = new JArray(Page(userTrades.Where(t => (string)t["owner"] == owner), start, end, pageSize).Select(View)) });
            case "private/get-order-history":
                return Ok(new JObject { ["order_list"] = new JArray(Page(allOrders.Values.Where(o => (string)o["owner"] == owner && !orders.ContainsKey((string)o["order_id"]!)), start, end, pageSize).Select(View)) });
        }
        return Error(404, "unknown method");
    }

    private static JObject Ok(JObject result) => new JObject { ["code"] = 0, ["result"] = result };

    /// <summary>Records of [from, to) by create_time (the exchange's start is inclusive, its end exclusive), newest first, at most a page.</summary>
    private static IEnumerable<JObject> Page(IEnumerable<JObject> records, long from, long to, int pageSize) =>
        records.Where(r => (long)r["create_time"]! >= from && (long)r["create_time"]! < to).OrderByDescending(r => (long)r["create_time"]!).Take(pageSize);

    /// <summary>A record as the account sees it (without the server's own fields).</summary>
    private static JObject View(JObject record)
    {
        var view = (JObject)record.DeepClone();
        view.Remove("owner");
        view.Remove("remaining");
        return view;
    }

    /// <summary>Takes the order, pushes it as accepted and matches it; a market order (no price) has limit_price 0, a number as the part reads it.</summary>
    private string Place(string owner, JObject request)
    {
        string id = (nextOrder++).ToString();
        long now = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds();
        var order = new JObject { ["order_id"] = id, ["owner"] = owner, ["client_oid"] = request["client_oid"], ["instrument_name"] = request["instrument_name"],
            ["side"] = request["side"], ["order_type"] = ((string)request["type"] ?? "LIMIT").ToUpperInvariant(), ["type"] = request["type"],
            ["limit_price"] = request["price"] ?? 0.0, ["price"] = request["price"], ["quantity"] = request["quantity"], ["time_in_force"] = request["time_in_force"],
            ["status"] = "ACTIVE", ["cumulative_quantity"] = 0.0, ["cumulative_value"] = 0.0, ["avg_price"] = 0.0, ["create_time"] = now, ["update_time"] = now };
        allOrders[id] = order;
        PushUser(owner, "user.order", View(order));
        Match(id, order);
        return id;
    }

    /// <summary>The order left the book: it is pushed with its final status.</summary>
    private void Close(JObject order, string status)
    {
        order["status"] = status;
        order["update_time"] = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds();
        PushUser((string)order["owner"]!, "user.order", View(order));
        PushUser((string)order["owner"]!, "user.balance", Balance((string)order["owner"]!));
    }

    /// <summary>A fill of an order: its cumulative figures, the account's trade, fee, position and realised PnL.</summary>
    private void Fill(JObject order, double quantity, double price, long time)
    {
        string owner = (string)order["owner"]!, instrument = (string)order["instrument_name"]!;
        bool buy = (string)order["side"] == "BUY";
        double filled = (double)order["cumulative_quantity"]! + quantity, value = (double)order["cumulative_value"]! + quantity * price;
        order["cumulative_quantity"] = filled;
        order["cumulative_value"] = value;
        order["avg_price"] = value / filled;
        order["update_time"] = time;
        double fee = quantity * price * FeeRate;
        var trade = new JObject { ["trade_id"] = (nextTrade++).ToString(), ["owner"] = owner, ["order_id"] = order["order_id"], ["instrument_name"] = instrument,
            ["side"] = order["side"], ["traded_price"] = price, ["traded_quantity"] = quantity, ["fee"] = fee, ["fee_currency"] = "USDT", ["create_time"] = time };
        userTrades.Add(trade);
        double dq = buy ? quantity : -quantity, pnl = 0;
        var (q, cost) = positions.GetValueOrDefault((owner, instrument));
        if (q == 0 || Math.Sign(q) == Math.Sign(dq))
            (q, cost) = (q + dq, cost + dq * price);
        else
        {
            double closed = Math.Min(Math.Abs(dq), Math.Abs(q));
            pnl = closed * (price - cost / q) * Math.Sign(q);
            cost = Math.Abs(dq) <= Math.Abs(q) ? cost * (q + dq) / q : (q + dq) * price;
            q += dq;
        }
        positions[(owner, instrument)] = (q, Math.Abs(q) < 1e-12 ? 0 : cost);
        if (spot)
            (holdings[(owner, instrument.Split('_')[0])], pnl) = (holdings.GetValueOrDefault((owner, instrument.Split('_')[0])) + dq, -dq * price);
        balances[owner] = balances.GetValueOrDefault(owner, InitialBalance) - fee + pnl;
        PushUser(owner, "user.trade", View(trade));
        PushUser(owner, "user.positions", Positions(owner).ToArray());
        if (filled < (double)order["quantity"]!)
        {
            PushUser(owner, "user.order", View(order));
            PushUser(owner, "user.balance", Balance(owner));
        }
        else
            Close(order, "FILLED");
    }

    /// <summary>The account's USDT balance: resting orders' value reserved; on a spot exchange also the products bought.</summary>
    private JObject[] Balance(string owner)
    {
        double balance = balances.GetValueOrDefault(owner, InitialBalance);
        double reserved = orders.Values.Where(o => (string)o["owner"] == owner).Sum(o => (double)o["remaining"]! * (double)o["price"]!);
        return holdings.Where(h => h.Key.owner == owner).Select(h => new JObject { ["currency"] = h.Key.currency, ["balance"] = h.Value, ["available"] = h.Value, ["order"] = 0.0, ["stake"] = 0.0 })
            .Prepend(new JObject { ["currency"] = "USDT", ["balance"] = balance, ["available"] = balance - reserved, ["order"] = reserved, ["stake"] = 0.0 }).ToArray();
    }

    private IEnumerable<JObject> Positions(string owner) => positions.Where(p => p.Key.owner == owner).Select(p => new JObject
    {
        ["instrument_name"] = p.Key.instrument, ["quantity"] = p.Value.quantity, ["open_pos_cost"] = p.Value.cost, ["cost"] = p.Value.cost,
        ["mark_price"] = lastPrice.GetValueOrDefault(p.Key.instrument), ["type"] = "PERPETUAL_SWAP",
        ["update_timestamp_ms"] = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds(),
    });

    private void PushUser(string owner, string channel, params JObject[] data)
    {
        var message = new JObject { ["id"] = -1, ["method"] = "subscribe", ["code"] = 0, ["result"] = new JObject
            { ["subscription"] = channel, ["channel"] = channel, ["data"] = new JArray(data) } };
        List<Session> targets;
        lock (sessions)
            targets = sessions.Where(s => s.Key == owner && s.Channels.Contains(channel)).ToList();
        foreach (var session in targets)
            session.Send(message);
    }

    private static JObject Error(int code, string message) => new JObject { ["code"] = code, ["message"] = message };

    /// <summary>Fills the order against the opposite resting orders that its price crosses; a limit rest rests.</summary>
    private void Match(string id, JObject order)
    {
        string instrument = (string)order["instrument_name"]!;
        bool buy = (string)order["side"] == "BUY";
        bool market = string.Equals((string)order["type"], "market", StringComparison.OrdinalIgnoreCase);
        double price = (double?)order["price"] ?? 0, remaining = (double)order["quantity"]!;
        var trades = new JArray();
        var book = orders.Where(o => (string)o.Value["instrument_name"] == instrument && ((string)o.Value["side"] == "BUY") != buy)
            .Where(o => market || (buy ? (double)o.Value["price"]! <= price : (double)o.Value["price"]! >= price))
            .OrderBy(o => buy ? (double)o.Value["price"]! : -(double)o.Value["price"]!).ThenBy(o => int.Parse(o.Key)).ToList();
        foreach (var resting in book)
        {
            if (remaining <= 0)
                break;
            double left = (double)resting.Value["remaining"]!, fill = Math.Min(left, remaining), at = (double)resting.Value["price"]!;
            remaining -= fill;
            if (left - fill <= 0)
                orders.Remove(resting.Key);
            else
                resting.Value["remaining"] = left - fill;
            lastPrice[instrument] = at;
            var day = dayStats.GetValueOrDefault(instrument, (at, at, at, 0));
            dayStats[instrument] = (day.open, Math.Max(day.high, at), Math.Min(day.low, at), day.volume + fill);
            long time = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds();
            Fill(order, fill, at, time);
            Fill(resting.Value, fill, at, time);
            trades.Add(new JObject { ["d"] = (nextTrade++).ToString(), ["s"] = buy ? "BUY" : "SELL", ["p"] = at, ["q"] = fill,
                ["t"] = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds(), ["i"] = instrument });
        }
        if (remaining > 0 && !market)
        {
            order["remaining"] = remaining;
            orders[id] = order;
            PushUser((string)order["owner"]!, "user.balance", Balance((string)order["owner"]!));
        }
        else if (remaining > 0)
            Close(order, "CANCELED");
        if (trades.Count > 0)
        {
            Publish("trade." + instrument, "trade", instrument, trades);
            Publish("ticker." + instrument, "ticker", instrument, new JArray(Ticker(instrument)));
        }
        PublishBook(instrument);
    }

    private JObject Book(string instrument, int depth)
    {
        JArray Levels(string side, bool descending)
        {
            var levels = orders.Values.Where(o => (string)o["instrument_name"] == instrument && (string)o["side"] == side)
                .GroupBy(o => (double)o["price"]!).OrderBy(g => descending ? -g.Key : g.Key).Take(depth);
            return new JArray(levels.Select(g => new JArray(g.Key, g.Sum(o => (double)o["remaining"]!), g.Count())));
        }
        return new JObject { ["bids"] = Levels("BUY", true), ["asks"] = Levels("SELL", false), ["t"] = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds() };
    }

    private JObject Ticker(string instrument)
    {
        var top = Book(instrument, 1);
        var ticker = new JObject { ["i"] = instrument, ["b"] = top["bids"]!.FirstOrDefault()?[0], ["k"] = top["asks"]!.FirstOrDefault()?[0],
            ["a"] = lastPrice.TryGetValue(instrument, out var last) ? last : null, ["t"] = top["t"] };
        if (dayStats.TryGetValue(instrument, out var day))
            (ticker["h"], ticker["l"], ticker["v"], ticker["c"]) = (day.high, day.low, day.volume, (last - day.open) / day.open);
        return ticker;
    }

    /// <summary>The mark price: the middle of the top of the book, else the last price.</summary>
    private double? MarkPrice(string instrument)
    {
        var top = Book(instrument, 1);
        if (top["bids"]!.FirstOrDefault() is JToken bid && top["asks"]!.FirstOrDefault() is JToken ask)
            return ((double)bid[0]! + (double)ask[0]!) / 2;
        return lastPrice.TryGetValue(instrument, out var last) ? last : null;
    }

    /// <summary>A price channel's value: mark.X, funding.X ((mark - index) / index) of an instrument, index.X (the last
    /// price) of the instrument whose base and quote X begins with.</summary>
    private double? Price(string channel)
    {
        var parts = channel.Split('.', 2);
        string instrument = parts[0] == "index" ? lastPrice.Keys.FirstOrDefault(i => parts[1].StartsWith(i.Replace("_", ""))) ?? "" : parts[1];
        double? index = lastPrice.TryGetValue(instrument, out var last) ? last : null;
        return parts[0] switch { "mark" => MarkPrice(instrument), "index" => index, "funding" => (MarkPrice(instrument) - index) / index, _ => null };
    }

    private void PublishPrices(IEnumerable<string> channels)
    {
        foreach (string channel in channels)
            if (Price(channel) is double value)
                Publish(channel, channel.Split('.')[0], channel.Split('.', 2)[1], new JArray(new JObject { ["v"] = value, ["t"] = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds() }));
    }

    private void PublishBook(string instrument)
    {
        PublishPrices(SubscribedChannels().Where(c => c.StartsWith("mark.") || c.StartsWith("index.") || c.StartsWith("funding.")).ToList());
        foreach (string channel in SubscribedChannels().Where(c => c.StartsWith("book." + instrument)).ToList())
            Publish(channel, "book", instrument, new JArray(Book(instrument, Depth(channel))));
    }

    private static int Depth(string channel) => channel.Split('.') is { Length: 3 } parts ? int.Parse(parts[2]) : 10;

    private IEnumerable<string> SubscribedChannels()
    {
        lock (sessions)
            return sessions.SelectMany(s => s.Channels).Distinct().ToList();
    }

    private void Publish(string channel, string kind, string instrument, JArray data)
    {
        var message = new JObject { ["id"] = -1, ["method"] = "subscribe", ["code"] = 0, ["result"] = new JObject
            { ["instrument_name"] = instrument, ["subscription"] = channel, ["channel"] = kind, ["data"] = data } };
        List<Session> targets;
        lock (sessions)
            targets = sessions.Where(s => s.Channels.Contains(channel)).ToList();
        foreach (var session in targets)
            session.Send(message);
    }

    private async Task RunSession(HttpListenerContext ctx)
    {
        Session session;
        try { session = new Session((await ctx.AcceptWebSocketAsync(null)).WebSocket); } catch { return; }
        lock (sessions)
            sessions.Add(session);
        session.Send(new JObject { ["id"] = 1, ["method"] = "public/heartbeat", ["code"] = 0 });
        var buffer = new byte[65536];
        try
        {
            while (session.Socket.State == WebSocketState.Open)
            {
                var text = new StringBuilder();
                WebSocketReceiveResult r;
                do
                {
                    r = await session.Socket.ReceiveAsync(buffer, CancellationToken.None);
                    text.Append(Encoding.UTF8.GetString(buffer, 0, r.Count));
                } while (!r.EndOfMessage && r.MessageType != WebSocketMessageType.Close);
                if (r.MessageType == WebSocketMessageType.Close)
                    break;
                lock (orders)
                    OnSocketMessage(session, JObject.Parse(text.ToString()));
            }
        }
        catch { }
        lock (sessions)
            sessions.Remove(session);
    }

    private void OnSocketMessage(Session session, JObject request)
    {
        string method = (string)request["method"]!;
        if (method == "public/respond-heartbeat")
        {
            Interlocked.Increment(ref HeartbeatsAnswered);
            return;
        }
        if (method == "public/auth")
        {
            string key = (string)request["api_key"] ?? "";
            bool known = accounts.TryGetValue(key, out var secret);
            using var hmac = new HMACSHA256(Encoding.UTF8.GetBytes(secret ?? ""));
            bool signed = known && Convert.ToHexString(hmac.ComputeHash(Encoding.UTF8.GetBytes(
                method + (long)request["id"]! + key + (long)request["nonce"]!))).ToLowerInvariant() == (string)request["sig"];
            if (signed)
                session.Key = key;
            session.Send(new JObject { ["id"] = request["id"], ["method"] = method, ["code"] = signed ? 0 : 40101, ["message"] = signed ? null : "bad signature" });
            return;
        }
        if (method != "subscribe" && method != "unsubscribe")
        {
            session.Send(new JObject { ["id"] = request["id"], ["method"] = method, ["code"] = 404, ["message"] = "unknown method" });
            return;
        }
        var channels = request["params"]?["channels"]?.Select(c => (string)c!).ToList() ?? new List<string>();
        if (session.Key == null && channels.Any(c => c.StartsWith("user.")))
        {
            session.Send(new JObject { ["id"] = request["id"], ["method"] = method, ["code"] = 40103, ["message"] = "not authenticated" });
            return;
        }
        lock (sessions)
            foreach (string c in channels)
                if (method == "subscribe") session.Channels.Add(c); else session.Channels.Remove(c);
        session.Send(new JObject { ["id"] = request["id"], ["method"] = method, ["code"] = 0 });
        if (method != "subscribe")
            return;
        // A snapshot of the book, ticker or price on subscribe; trades come as they happen.
        PublishPrices(channels);
        foreach (string c in channels)
        {
            var parts = c.Split('.');
            if (parts.Length < 2 || !orders.Values.Any(o => (string)o["instrument_name"] == parts[1]) && !lastPrice.ContainsKey(parts[1]))
                continue;
            if (parts[0] == "book")
                Publish(c, "book", parts[1], new JArray(Book(parts[1], Depth(c))));
            else if (parts[0] == "ticker")
                Publish(c, "ticker", parts[1], new JArray(Ticker(parts[1])));
        }
    }

    private sealed class Session
    {
        public Session(WebSocket socket) => Socket = socket;

        public WebSocket Socket { get; }
        public HashSet<string> Channels { get; } = new();
        public string Key { get; set; }

        public void Send(JObject message)
        {
            lock (this)
            {
                try { Socket.SendAsync(Encoding.UTF8.GetBytes(message.ToString(Newtonsoft.Json.Formatting.None)), WebSocketMessageType.Text, true, CancellationToken.None).Wait(); }
                catch { }
            }
        }
    }

    public void Dispose() => listener.Close();
}
