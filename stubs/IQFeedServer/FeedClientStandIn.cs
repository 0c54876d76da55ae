// Stands in for the IQFeed desktop feed client (the local program the vendor of 040_Requests reaches over its local
// TCP ports). It listens on 127.0.0.1 on four free ports (level 1, lookup/history, level 2, admin) and answers the
// lines the part's request classes write, as they write them: the command texts and separators of the part are hidden
// strings, so they arrive as the part's markers (e.g. "{WatchCommand}", "{FieldSeparator}", line end "{g:B092-B0CE}"), and this
// stand-in reads them as such. Its answers are comma-separated lines in the shape the part's IQFeedConnection reads:
// replies under a request id in field 0 ending with "id,END" (or "id,ERROR,text"), streaming lines tagged in field 0,
// and the admin stats line that the part's IQAdminStatsMessage reads. Written from the callers, not from the client.
using System.Collections.Concurrent;
using System.Globalization;
using System.Net;
using System.Net.Sockets;
using System.Text;

namespace IQFeedServer;

/// <summary>One instrument of the stand-in: lookup data, the current quote, the book and the trades of its history.</summary>
public sealed class FeedSymbol
{
    public string Symbol { get; init; }
    public int ExchangeId { get; init; }
    public int TypeId { get; init; }
    public string Description { get; init; }
    public double MinTick { get; init; } = 0.01;
    public int Precision { get; init; } = 2;
    public string Currency { get; init; } = "USD";
    public double Bid { get; set; }
    public double BidSize { get; set; }
    public double Ask { get; set; }
    public double AskSize { get; set; }
    public double Open { get; set; }
    public double High { get; set; }
    public double Low { get; set; }
    public double PreviousClose { get; set; }
    public long Volume { get; set; }

    /// <summary>Book rows by order: id → (side "Bid"/"Ask", price, size, market maker).</summary>
    public SortedDictionary<long, (string Side, double Price, long Size, string Market)> Orders { get; } = new();

    /// <summary>Trades of the history, in time order (exchange time): time, price, size, bid, ask, aggressor code.</summary>
    public List<(DateTime Time, double Price, long Size, double Bid, double Ask, int Aggressor)> Trades { get; } = new();

    /// <summary>Daily bars (exchange date): date, open, high, low, close, volume, open interest.</summary>
    public List<(DateTime Date, double Open, double High, double Low, double Close, long Volume, long OpenInterest)> Days { get; } = new();
}

public sealed class FeedClientStandIn : IDisposable
{
    // The texts the part writes and reads (its hidden strings are markers made from their names; the a.g table's
    // markers carry the code points of the accessor's name).
    public const string LineEnd = "{g:B092-B0CE}";
    public const string Separator = "{FieldSeparator}";
    public const string AdminStatsTag = "{g:B092-B0D3}";
    public const string AdminStatsKind = "{g:B092-B0F7}";
    public const string AdminConnectedStatus = "{g:B0C0}";

    private readonly TcpListener level1 = new(IPAddress.Loopback, 0);
    private readonly TcpListener lookup = new(IPAddress.Loopback, 0);
    private readonly TcpListener level2 = new(IPAddress.Loopback, 0);
    private readonly TcpListener admin = new(IPAddress.Loopback, 0);
    private readonly CancellationTokenSource stop = new();
    private readonly ConcurrentDictionary<Client, byte> level1Clients = new();
    private readonly ConcurrentDictionary<Client, byte> level2Clients = new();

    public ConcurrentDictionary<string, FeedSymbol> Symbols { get; } = new(StringComparer.OrdinalIgnoreCase);
    public SortedDictionary<int, string> Exchanges { get; } = new();
    public SortedDictionary<int, string> SecurityTypes { get; } = new();
    public string Version { get; set; } = "6.2.0.25";

    /// <summary>Every line received, by channel ("level1", "lookup", "level2", "admin").</summary>
    public ConcurrentQueue<(string Channel, string Line)> Received { get; } = new();

    public FeedClientStandIn()
    {
        foreach (var (listener, name) in new[] { (level1, "level1"), (lookup, "lookup"), (level2, "level2"), (admin, "admin") })
        {
            listener.Start();
            _ = AcceptLoop(listener, name);
        }
    }

    public int Level1Port => ((IPEndPoint)level1.LocalEndpoint).Port;
    public int LookupPort => ((IPEndPoint)lookup.LocalEndpoint).Port;
    public int Level2Port => ((IPEndPoint)level2.LocalEndpoint).Port;
    public int AdminPort => ((IPEndPoint)admin.LocalEndpoint).Port;

    /// <summary>A new quote for a symbol: sent to every level 1 client watching it, with the letters of what changed.</summary>
    public void PublishQuote(string symbol, double bid, double bidSize, double ask, double askSize)
    {
        var s = Symbols[symbol];
        var changed = (s.Bid != bid || s.BidSize != bidSize ? "b" : "") + (s.Ask != ask || s.AskSize != askSize ? "a" : "");
        (s.Bid, s.BidSize, s.Ask, s.AskSize) = (bid, bidSize, ask, askSize);
        foreach (var c in level1Clients.Keys.Where(c => c.Watches.ContainsKey(s.Symbol)))
            c.Write(QuoteLine(s, changed, null));
    }

    /// <summary>A trade: joins the history and goes to level 1 watchers as a quote update with "C" (last changed).</summary>
    public void PublishTrade(string symbol, DateTime exchangeTime, double price, long size, int condition)
    {
        var s = Symbols[symbol];
        s.Trades.Add((exchangeTime, price, size, s.Bid, s.Ask, 0));
        s.Volume += size;
        var changed = "C";
        if (price > s.High || s.High == 0) { s.High = price; changed += "h"; }
        if (price < s.Low || s.Low == 0) { s.Low = price; changed += "l"; }
        foreach (var c in level1Clients.Keys.Where(c => c.Watches.ContainsKey(s.Symbol)))
            c.Write(QuoteLine(s, changed, (exchangeTime, price, size, condition)));
    }

    /// <summary>A book change (order add/change, or removal when size is 0) sent to level 2 watchers of the symbol.</summary>
    public void PublishOrder(string symbol, long orderId, string side, double price, long size, string market, DateTime exchangeTime)
    {
        var s = Symbols[symbol];
        if (size == 0)
            s.Orders.Remove(orderId);
        else
            s.Orders[orderId] = (side, price, size, market);

        foreach (var c in level2Clients.Keys)
            if (c.Watches.TryGetValue(s.Symbol, out var byPrice))
                foreach (var line in BookChangeLines(s, orderId, side, price, size, market, exchangeTime, byPrice))
                    c.Write(line);
    }

    public void Dispose()
    {
        stop.Cancel();
        foreach (var l in new[] { level1, lookup, level2, admin })
            l.Stop();
        foreach (var c in level1Clients.Keys.Concat(level2Clients.Keys))
            c.Close();
    }

    private sealed class Client
    {
        private readonly TcpClient tcp;
        private readonly object writeLock = new();

        public Client(TcpClient tcp) => this.tcp = tcp;

        /// <summary>Watched symbols; for level 2 the value says by price level (true) or by order (false).</summary>
        public ConcurrentDictionary<string, bool> Watches { get; } = new(StringComparer.OrdinalIgnoreCase);

        public bool News { get; set; }

        public Stream Stream => tcp.GetStream();

        public void Write(string line)
        {
            var bytes = Encoding.ASCII.GetBytes(line + "\r\n");
            lock (writeLock)
            {
                try { tcp.GetStream().Write(bytes); } catch (IOException) { } catch (ObjectDisposedException) { }
            }
        }

        public void Close() => tcp.Close();
    }

    private async Task AcceptLoop(TcpListener listener, string channel)
    {
        while (!stop.IsCancellationRequested)
        {
            TcpClient tcp;
            try { tcp = await listener.AcceptTcpClientAsync(stop.Token); }
            catch { return; }
            _ = Task.Run(() => Serve(new Client(tcp), channel));
        }
    }

    private async Task Serve(Client client, string channel)
    {
        if (channel == "level1") level1Clients[client] = 0;
        if (channel == "level2") level2Clients[client] = 0;
        var buffer = new byte[8192];
        var text = new StringBuilder();
        try
        {
            while (!stop.IsCancellationRequested)
            {
                var n = await client.Stream.ReadAsync(buffer, stop.Token);
                if (n == 0)
                    break;
                text.Append(Encoding.ASCII.GetString(buffer, 0, n));
                int end;
                while ((end = text.ToString().IndexOf(LineEnd, StringComparison.Ordinal)) >= 0)
                {
                    var line = text.ToString(0, end);
                    text.Remove(0, end + LineEnd.Length);
                    Received.Enqueue((channel, line));
                    try { Handle(client, channel, line); }
                    catch (Exception e) { Console.Error.WriteLine($"IQFeed stand-in: {channel} '{line}': {e.Message}"); }
                }
            }
        }
        catch { }
        finally
        {
            level1Clients.TryRemove(client, out _);
            level2Clients.TryRemove(client, out _);
            client.Close();
        }
    }

    private void Handle(Client client, string channel, string line)
    {
        switch (channel)
        {
            case "admin":
                // Any admin command is answered with the stats line (the part reads fields 2..20).
                client.Write(string.Join(",", AdminStatsTag, AdminStatsKind, "127.0.0.1", Level1Port.ToString(CultureInfo.InvariantCulture), "500",
                    Symbols.Count.ToString(CultureInfo.InvariantCulture), "1", "0", "0", "0", "", "", AdminConnectedStatus, Version, "user",
                    "0", "0", "0", "0", "0", "0"));
                return;
            case "level1":
                HandleLevel1(client, line);
                return;
            case "level2":
                HandleLevel2(client, line);
                return;
            default:
                HandleLookup(client, line);
                return;
        }
    }

    private void HandleLevel1(Client client, string line)
    {
        if (TryCommand(line, "{WatchCommand}", out var symbol))
        {
            if (!Symbols.TryGetValue(symbol, out var s))
            {
                client.Write($"NOTFOUND,{symbol}");
                return;
            }
            client.Watches[s.Symbol] = false;
            client.Write(string.Join(",", "FUND", s.Symbol, s.ExchangeId.ToString(CultureInfo.InvariantCulture), D(s.MinTick), s.Precision.ToString(CultureInfo.InvariantCulture),
                "", "", "", s.Currency, "09:30:00", "16:00:00", s.Volume.ToString(CultureInfo.InvariantCulture), "", D(s.Open), ""));
            client.Write(QuoteLine(s, "baohlc", null));
        }
        else if (TryCommand(line, "{RemoveWatchCommand}", out symbol))
            client.Watches.TryRemove(symbol, out _);
        else if (line == "{NewsOnCommand}")
            client.News = true;
        else if (line == "{NewsOffCommand}")
            client.News = false;
    }

    private void HandleLevel2(Client client, string line)
    {
        bool byPrice;
        string symbol;
        if (TryCommand(line, "{PriceLevelWatchCommand}", out var rest))
            (byPrice, symbol) = (true, rest.Split(Separator)[0]);
        else if (TryCommand(line, "{MarketByOrderWatchCommand}", out rest))
            (byPrice, symbol) = (false, rest);
        else
        {
            if (TryCommand(line, "{Level2RemoveWatchCommand}", out rest))
                client.Watches.TryRemove(rest, out _);
            return;
        }

        if (!Symbols.TryGetValue(symbol, out var s))
        {
            client.Write($"NOTFOUND,{symbol}");
            return;
        }

        client.Watches[s.Symbol] = byPrice;
        var now = DateTime.UtcNow;
        if (byPrice)
        {
            foreach (var level in s.Orders.Values.GroupBy(o => (o.Side, o.Price)))
                client.Write(string.Join(",", "LEVEL", s.Symbol, level.Key.Side, D(level.Key.Price), level.Sum(o => o.Size).ToString(CultureInfo.InvariantCulture), Day(now), Tod(now)));
        }
        else
        {
            foreach (var (id, o) in s.Orders)
                client.Write(string.Join(",", "ORDER", s.Symbol, o.Side, D(o.Price), o.Size.ToString(CultureInfo.InvariantCulture), id.ToString(CultureInfo.InvariantCulture), o.Market, Day(now), Tod(now)));
        }
    }

    private IEnumerable<string> BookChangeLines(FeedSymbol s, long orderId, string side, double price, long size, string market, DateTime time, bool byPrice)
    {
        if (!byPrice)
        {
            yield return size == 0
                ? string.Join(",", "ORDERDEL", s.Symbol, side, orderId.ToString(CultureInfo.InvariantCulture), Day(time), Tod(time))
                : string.Join(",", "ORDER", s.Symbol, side, D(price), size.ToString(CultureInfo.InvariantCulture), orderId.ToString(CultureInfo.InvariantCulture), market, Day(time), Tod(time));
            yield break;
        }

        var levelSize = s.Orders.Values.Where(o => o.Side == side && o.Price == price).Sum(o => o.Size);
        yield return levelSize == 0
            ? string.Join(",", "LEVELDEL", s.Symbol, side, D(price), Day(time), Tod(time))
            : string.Join(",", "LEVEL", s.Symbol, side, D(price), levelSize.ToString(CultureInfo.InvariantCulture), Day(time), Tod(time));
    }

    private void HandleLookup(Client client, string line)
    {
        if (TryCommand(line, "{g:B0AD-B0CE}", out var rest))
        {
            var id = rest;
            foreach (var (exId, name) in Exchanges)
                client.Write($"{id},{exId},{name}");
            client.Write($"{id},END");
        }
        else if (TryCommand(line, "{g:B0AD-B0B0}", out rest))
        {
            var id = rest;
            foreach (var (typeId, name) in SecurityTypes)
                client.Write($"{id},{typeId},{name}");
            client.Write($"{id},END");
        }
        else if (TryCommand(line, "{SymbolFilterCommand}", out rest))
        {
            // field to search, search text, filter type, filter values (type ids, comma separated), request id
            var f = rest.Split(Separator);
            var id = f[4];
            var types = f[3].Split(',', StringSplitOptions.RemoveEmptyEntries | StringSplitOptions.TrimEntries).Select(int.Parse).ToHashSet();
            foreach (var s in Symbols.Values.OrderBy(s => s.Symbol, StringComparer.Ordinal))
                if (s.Symbol.Contains(f[1], StringComparison.OrdinalIgnoreCase) && (types.Count == 0 || types.Contains(s.TypeId)))
                    client.Write($"{id},{s.Symbol},{s.ExchangeId},{s.TypeId},{s.Description}");
            client.Write($"{id},END");
        }
        else if (TryCommand(line, "{TicksByRangeCommand}", out rest))
        {
            // symbol, begin, end, max, begin filter, end filter, direction, request id, per send
            var f = rest.Split(Separator);
            if (!Reply(client, f[0], f[7], out var s))
                return;
            // The begin/end fields are written in the part's hidden date format and can't be read back: every trade of
            // the symbol is sent, oldest first, up to the maximum when one is given.
            var max = int.Parse(f[3], CultureInfo.InvariantCulture);
            foreach (var t in Take(s.Trades.OrderBy(t => t.Time), max))
                client.Write($"{f[7]},{Stamp(t.Time)},{D(t.Price)},{t.Size},{D(t.Bid)},{D(t.Ask)},{t.Aggressor}");
            client.Write($"{f[7]},END");
        }
        else if (TryCommand(line, "{IntervalBarsByRangeCommand}", out rest))
        {
            // symbol, interval (s), begin, end, max, begin filter, end filter, direction, request id, per send, type, label
            var f = rest.Split(Separator);
            if (!Reply(client, f[0], f[8], out var s))
                return;
            var seconds = int.Parse(f[1], CultureInfo.InvariantCulture);
            var bars = s.Trades.GroupBy(t => new DateTime(t.Time.Ticks - t.Time.Ticks % TimeSpan.FromSeconds(seconds).Ticks)).OrderBy(g => g.Key);
            foreach (var bar in Take(bars, int.Parse(f[4], CultureInfo.InvariantCulture)))
                client.Write($"{f[8]},{Stamp(bar.Key)},{D(bar.First().Price)},{D(bar.Max(t => t.Price))},{D(bar.Min(t => t.Price))},{D(bar.Last().Price)},{bar.Sum(t => t.Size)},{bar.Count()}");
            client.Write($"{f[8]},END");
        }
        else if (TryCommand(line, "{DailyBarsByRangeCommand}", out rest))
        {
            // symbol, begin, end, max, direction, request id, per send
            var f = rest.Split(Separator);
            if (!Reply(client, f[0], f[5], out var s))
                return;
            foreach (var d in Take(s.Days.OrderBy(d => d.Date), int.Parse(f[3], CultureInfo.InvariantCulture)))
                client.Write($"{f[5]},{Stamp(d.Date)},{D(d.Open)},{D(d.High)},{D(d.Low)},{D(d.Close)},{d.Volume},{d.OpenInterest}");
            client.Write($"{f[5]},END");
        }
        else if (TryCommand(line, "{WeeklyBarsCommand}", out rest) || TryCommand(line, "{MonthlyBarsCommand}", out rest))
        {
            // symbol, count, direction, request id, per send, include partial: the last `count` periods, each dated by
            // its last trading day.
            var weekly = line.StartsWith("{WeeklyBarsCommand}", StringComparison.Ordinal);
            var f = rest.Split(Separator);
            if (!Reply(client, f[0], f[3], out var s))
                return;
            var periods = s.Days.OrderBy(d => d.Date)
                .GroupBy(d => weekly ? d.Date.AddDays(-(((int)d.Date.DayOfWeek + 6) % 7)) : new DateTime(d.Date.Year, d.Date.Month, 1))
                .ToList();
            var count = int.Parse(f[1], CultureInfo.InvariantCulture);
            foreach (var p in periods.Skip(Math.Max(0, periods.Count - count)))
                client.Write($"{f[3]},{Stamp(p.Last().Date)},{D(p.First().Open)},{D(p.Max(d => d.High))},{D(p.Min(d => d.Low))},{D(p.Last().Close)},{p.Sum(d => d.Volume)},{p.Last().OpenInterest}");
            client.Write($"{f[3]},END");
        }
    }

    /// <summary>For a history request: the symbol, or an error reply under the id when the symbol is unknown.</summary>
    private bool Reply(Client client, string symbol, string id, out FeedSymbol s)
    {
        if (Symbols.TryGetValue(symbol, out s))
            return true;
        client.Write($"{id},ERROR,Invalid symbol.");
        return false;
    }

    private static IEnumerable<T> Take<T>(IEnumerable<T> items, int max) => max > 0 ? items.Take(max) : items;

    private static bool TryCommand(string line, string command, out string rest)
    {
        rest = line.StartsWith(command, StringComparison.Ordinal) ? line[command.Length..] : null;
        return rest != null;
    }

    private static string QuoteLine(FeedSymbol s, string changed, (DateTime Time, double Price, long Size, int Condition)? trade) => string.Join(",",
        "QUOTE", s.Symbol, changed, D(s.Bid), D(s.BidSize), D(s.Ask), D(s.AskSize),
        trade == null ? "" : D(trade.Value.Price), trade == null ? "" : trade.Value.Size.ToString(CultureInfo.InvariantCulture),
        trade == null ? "" : Day(trade.Value.Time), trade == null ? "" : Tod(trade.Value.Time),
        D(s.Open), D(s.High), D(s.Low), D(s.PreviousClose), "", s.Volume.ToString(CultureInfo.InvariantCulture), "", "",
        trade == null ? "" : trade.Value.Condition.ToString(CultureInfo.InvariantCulture));

    private static string D(double v) => v.ToString("R", CultureInfo.InvariantCulture);
    private static string Day(DateTime t) => t.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
    private static string Tod(DateTime t) => t.ToString("HH:mm:ss.fff", CultureInfo.InvariantCulture);
    private static string Stamp(DateTime t) => t.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture);
}
