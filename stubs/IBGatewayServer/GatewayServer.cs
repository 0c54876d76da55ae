// Stands in for the broker's trading workstation / gateway: a socket server on 127.0.0.1 speaking the framed protocol
// of stubs/IBApi (4-byte big-endian length, '\0'-separated fields, first the message name). It holds a list of
// instruments, answers contract searches from it, streams quotes for subscribed contracts (mended: at the mark price,
// which the fills take, not the list price), builds daily bars, keeps
// orders (a market order, or a limit order its price reaches, fills at once at the ask or bid and changes the portfolio,
// which goes to the account's subscribers as a portfolio update, and its cost or proceeds to the account's cash, sent
// to them as an account value; mended: a fill joins the account's line of the contract on that exchange, so a partial
// close keeps the average cost, where each fill was a line of its own and a reduction moved it), cancels working orders, and streams each position's P/L (reqPnLSingle: on the request
// and on each new mark price).
using System.Buffers.Binary;
using System.Collections.Concurrent;
using System.Globalization;
using System.Net;
using System.Net.Sockets;
using System.Text;

namespace IBGatewayServer;

public sealed record Instrument(int ConId, string Symbol, string SecType, string Exchange, string Currency, double Price, double MinTick,
    string LongName, string Multiplier = "");

public sealed class GatewayServer : IDisposable
{
    private static readonly CultureInfo Inv = CultureInfo.InvariantCulture;
    private readonly TcpListener listener = new(IPAddress.Loopback, 0);
    private readonly CancellationTokenSource cts = new();
    private int nextOrderId = 1;
    private readonly ConcurrentDictionary<int, (string Account, int ConId, Action<object[]> Send)> pnlRequests = new();
    private readonly ConcurrentDictionary<string, Action<object[]>> accountSubscribers = new();
    private readonly ConcurrentDictionary<int, double> marks = new();

    public List<Instrument> Instruments { get; } = new()
    {
        new(265598, "AAPL", "STK", "SMART", "USD", 190.25, 0.01, "APPLE INC"),
        new(272093, "MSFT", "STK", "SMART", "USD", 410.50, 0.01, "MICROSOFT CORP"),
        new(12087792, "EUR", "CASH", "IDEALPRO", "USD", 1.0850, 0.00005, "European Monetary Union Euro"),
    };
    public string Accounts { get; set; } = "DU100001,DU100002";
    /// <summary>Portfolio lines sent on an account-updates subscription: account, instrument, exchange, position, average cost.</summary>
    public List<(string Account, Instrument Instrument, string Exchange, decimal Position, double AverageCost)> Portfolio { get; } = new();
    /// <summary>Each account's cash in USD, its "TotalCashValue" account value: sent on an account-updates subscription and after each fill.</summary>
    public ConcurrentDictionary<string, double> Cash { get; } = new() { ["DU100001"] = 100000, ["DU100002"] = 25000 };
    public ConcurrentDictionary<int, string> OrderStates { get; } = new();
    /// <summary>The exchange of the contract each order was sent on.</summary>
    public ConcurrentDictionary<int, string> OrderExchanges { get; } = new();
    /// <summary>Client ids of every handshake seen, in order.</summary>
    public ConcurrentQueue<int> ClientIds { get; } = new();
    /// <summary>Names of all messages received, in order.</summary>
    public ConcurrentQueue<string> Received { get; } = new();

    public int Port => ((IPEndPoint)listener.LocalEndpoint).Port;

    /// <summary>A new mark price of an instrument: each P/L subscription of a position in it gets its new P/L.</summary>
    public void Mark(int conId, double price)
    {
        marks[conId] = price;
        foreach (var (reqId, r) in pnlRequests.Where(p => p.Value.ConId == conId))
            SendPnl(reqId, r.Account, conId, r.Send);
    }

    private double Price(Instrument i) => marks.TryGetValue(i.ConId, out var p) ? p : i.Price;

    /// <summary>pnlSingle: the account's position in the instrument (all its lines), its daily and unrealized P/L at the mark, its value.</summary>
    private void SendPnl(int reqId, string account, int conId, Action<object[]> send)
    {
        List<(string Account, Instrument Instrument, string Exchange, decimal Position, double AverageCost)> lines;
        lock (Portfolio)
            lines = Portfolio.Where(l => l.Account == account && l.Instrument.ConId == conId).ToList();
        if (lines.Count == 0)
            return;
        var price = Price(lines[0].Instrument);
        decimal position = lines.Sum(l => l.Position);
        double unrealized = lines.Sum(l => (double)l.Position * (price - l.AverageCost));
        send(new object[] { "pnlSingle", reqId, position, price - lines[0].Instrument.Price, unrealized, 0, (double)position * price });
    }

    private void SendPortfolioLine(Action<object[]> send, string account, Instrument i, string exchange)
    {
        List<(string Account, Instrument Instrument, string Exchange, decimal Position, double AverageCost)> lines;
        lock (Portfolio)
            lines = Portfolio.Where(l => l.Account == account && l.Instrument.ConId == i.ConId && l.Exchange == exchange).ToList();
        decimal position = lines.Sum(l => l.Position);
        double cost = position == 0 ? 0 : lines.Sum(l => (double)l.Position * l.AverageCost) / (double)position, price = Price(i);
        send(new object[] { "updatePortfolio", i.ConId, i.Symbol, i.SecType, "", 0, "", i.Multiplier, exchange, "", i.Currency, i.Symbol, i.Symbol,
            position, price, (double)position * price, cost, (double)position * (price - cost), 0, account });
    }

    public GatewayServer()
    {
        listener.Start();
        _ = AcceptLoop();
    }

    private async Task AcceptLoop()
    {
        while (!cts.IsCancellationRequested)
        {
            TcpClient client;
            try { client = await listener.AcceptTcpClientAsync(cts.Token); }
            catch { return; }
            _ = Task.Run(() => Serve(client));
        }
    }

    private void Serve(TcpClient client)
    {
        using var _ = client;
        var stream = client.GetStream();
        var sendLock = new object();
        void Send(params object[] fields)
        {
            var body = Encoding.UTF8.GetBytes(string.Join('\0', fields.Select(f => f is IFormattable x ? x.ToString(null, Inv) : f?.ToString() ?? "")));
            var frame = new byte[4 + body.Length];
            BinaryPrimitives.WriteInt32BigEndian(frame, body.Length);
            body.CopyTo(frame, 4);
            lock (sendLock) stream.Write(frame);
        }
        try
        {
            while (true)
            {
                var f = Read(stream);
                if (f == null) return;
                Received.Enqueue(f[0]);
                Handle(f, Send);
            }
        }
        catch (IOException) { }
        catch (ObjectDisposedException) { }
    }

    private void Handle(string[] f, Action<object[]> send)
    {
        void Send(params object[] x) => send(x);
        switch (f[0])
        {
            case "connect":
                ClientIds.Enqueue(int.Parse(f[2], Inv));
                Send("serverInfo", 1, DateTime.UtcNow.ToString("yyyyMMdd HH:mm:ss", Inv) + " UTC");
                Send("nextValidId", nextOrderId);
                Send("managedAccounts", Accounts);
                break;
            case "reqCurrentTime":
                Send("currentTime", DateTimeOffset.UtcNow.ToUnixTimeSeconds());
                break;
            case "reqAccountUpdates":
                if (f[1] != "1") break;
                accountSubscribers[f[2]] = send;
                List<(string Account, Instrument Instrument, string Exchange, decimal Position, double AverageCost)> held;
                lock (Portfolio)
                    held = Portfolio.Where(l => l.Account == f[2]).ToList();
                foreach (var l in held)
                {
                    var i = l.Instrument;
                    Send("updatePortfolio", i.ConId, i.Symbol, i.SecType, "", 0, "", i.Multiplier, l.Exchange, "", i.Currency, i.Symbol, i.Symbol,
                        l.Position, Price(i), (double)l.Position * Price(i), l.AverageCost, ((double)l.Position) * (Price(i) - l.AverageCost), 0, l.Account);
                }
                if (Cash.TryGetValue(f[2], out var cash))
                    Send("updateAccountValue", "TotalCashValue", cash, "USD", f[2]);
                break;
            case "reqPnLSingle":
            {
                int reqId = int.Parse(f[1], Inv);
                pnlRequests[reqId] = (f[2], int.Parse(f[4], Inv), send);
                SendPnl(reqId, f[2], int.Parse(f[4], Inv), send);
                break;
            }
            case "cancelPnLSingle":
                pnlRequests.TryRemove(int.Parse(f[1], Inv), out _);
                break;
            case "reqIds":
                Send("nextValidId", nextOrderId);
                break;
            case "reqContractDetails":
            {
                int reqId = int.Parse(f[1], Inv);
                var found = Match(f, 2).ToList();
                if (found.Count == 0)
                {
                    Send("error", reqId, 200, "No security definition has been found for the request", "");
                    break;
                }
                foreach (var i in found)
                    Send("contractDetails", reqId, i.ConId, i.Symbol, i.SecType, "", 0, "", i.Multiplier, i.Exchange, "", i.Currency, i.Symbol,
                        i.Symbol, i.Symbol, i.MinTick, i.LongName, "US/Eastern");
                Send("contractDetailsEnd", reqId);
                break;
            }
            case "reqMktData":
            {
                int id = int.Parse(f[1], Inv);
                var i = Match(f, 2).FirstOrDefault();
                if (i == null) { Send("error", id, 200, "No security definition has been found for the request", ""); break; }
                Send("tickPrice", id, 1, Price(i) - i.MinTick);
                Send("tickSize", id, 0, 100);
                Send("tickPrice", id, 2, Price(i) + i.MinTick);
                Send("tickSize", id, 3, 200);
                Send("tickPrice", id, 4, Price(i));
                Send("tickSize", id, 5, 10);
                break;
            }
            case "reqHistoricalData":
            {
                int id = int.Parse(f[1], Inv);
                var i = Match(f, 2).FirstOrDefault();
                if (i == null) { Send("error", id, 162, "Historical Market Data Service error message:No market data permissions", ""); break; }
                string end = f[14];
                var endDay = string.IsNullOrEmpty(end) ? DateTime.UtcNow.Date : DateTime.ParseExact(end[..8], "yyyyMMdd", Inv);
                int days = int.Parse(f[15].Split(' ')[0], Inv);
                var first = endDay.AddDays(-days + 1);
                for (int d = 0; d < days; d++)
                {
                    var day = first.AddDays(d);
                    double open = i.Price + d * i.MinTick * 10, close = open + i.MinTick * 5;
                    Send("historicalData", id, day.ToString("yyyyMMdd", Inv), open, close + i.MinTick * 3, open - i.MinTick * 3, close, 1000 + d, 50 + d, (open + close) / 2);
                }
                Send("historicalDataEnd", id, first.ToString("yyyyMMdd", Inv), endDay.ToString("yyyyMMdd", Inv));
                break;
            }
            case "placeOrder":
            {
                int id = int.Parse(f[1], Inv);
                OrderExchanges[id] = f[9];
                nextOrderId = Math.Max(nextOrderId, id + 1);
                var i = Match(f, 2).FirstOrDefault();
                bool buy = f[14] == "BUY";
                decimal quantity = decimal.Parse(f[15], Inv);
                double fill = i == null ? 0 : buy ? Price(i) + i.MinTick : Price(i) - i.MinTick;
                bool fills = i != null && (f[16] == "MKT" || (f[16] == "LMT" && (buy ? fill <= double.Parse(f[17], Inv) : fill >= double.Parse(f[17], Inv))));
                if (!fills)
                {
                    OrderStates[id] = "Submitted";
                    Send("orderStatus", id, "Submitted", 0, f[15], 0, 1000 + id, 0, 0, 0, "", 0);
                    break;
                }
                OrderStates[id] = "Filled";
                Send("orderStatus", id, "Filled", quantity, 0, fill, 1000 + id, 0, fill, 0, "", 0);
                lock (Portfolio)
                {
                    // one line per account, contract and exchange: adding averages its cost, reducing keeps it, reversing takes the fill's
                    int at = Portfolio.FindIndex(l => l.Account == f[20] && l.Instrument.ConId == i.ConId && l.Exchange == f[9]);
                    decimal had = at < 0 ? 0 : Portfolio[at].Position, signed = buy ? quantity : -quantity, now = had + signed;
                    double average = had == 0 || Math.Sign(now) != Math.Sign(had) ? fill
                        : Math.Sign(signed) == Math.Sign(had) ? ((double)had * Portfolio[at].AverageCost + (double)signed * fill) / (double)now : Portfolio[at].AverageCost;
                    if (at >= 0) Portfolio.RemoveAt(at);
                    Portfolio.Add((f[20], i, f[9], now, average));
                }
                double multiplier = double.TryParse(i.Multiplier, NumberStyles.Float, Inv, out var m) ? m : 1;
                double cost = (double)(buy ? quantity : -quantity) * fill * multiplier;
                double newCash = Cash.AddOrUpdate(f[20], -cost, (_, c) => c - cost);
                if (accountSubscribers.TryGetValue(f[20], out var subscriber))
                {
                    SendPortfolioLine(subscriber, f[20], i, f[9]);
                    subscriber(new object[] { "updateAccountValue", "TotalCashValue", newCash, "USD", f[20] });
                }
                break;
            }
            case "cancelOrder":
            {
                int id = int.Parse(f[1], Inv);
                if (!OrderStates.ContainsKey(id)) { Send("error", id, 10147, "OrderId " + id + " that needs to be cancelled is not found.", ""); break; }
                OrderStates[id] = "Cancelled";
                Send("orderStatus", id, "Cancelled", 0, 0, 0, 1000 + id, 0, 0, 0, "", 0);
                break;
            }
        }
    }

    /// <summary>Instruments fitting the contract fields from index i (conId, symbol, secType, …, exchange at i+7, currency at i+9).</summary>
    private IEnumerable<Instrument> Match(string[] f, int i)
    {
        int conId = int.TryParse(f[i], NumberStyles.Integer, Inv, out var c) ? c : 0;
        return Instruments.Where(x => (conId == 0 || x.ConId == conId)
            && (f[i + 1] == "" || string.Equals(x.Symbol, f[i + 1], StringComparison.OrdinalIgnoreCase))
            && (f[i + 2] == "" || x.SecType == f[i + 2])
            && (f[i + 9] == "" || x.Currency == f[i + 9]));
    }

    private static string[] Read(Stream s)
    {
        var head = new byte[4];
        if (!Fill(s, head)) return null;
        var body = new byte[BinaryPrimitives.ReadInt32BigEndian(head)];
        if (!Fill(s, body)) return null;
        return Encoding.UTF8.GetString(body).Split('\0');
    }

    private static bool Fill(Stream s, byte[] b)
    {
        int r = 0;
        while (r < b.Length) { int n = s.Read(b, r, b.Length - r); if (n <= 0) return false; r += n; }
        return true;
    }

    public void Dispose()
    {
        cts.Cancel();
        listener.Stop();
    }
}
