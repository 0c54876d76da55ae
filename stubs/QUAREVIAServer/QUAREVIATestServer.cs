// Stands in for: the broker's web API server (wss://api*.quarevia.com, demoapi.quarevia.com) and the updates host that
// serves its symbol files. A small server on 127.0.0.1 (free port): WebSocket sessions carrying protobuf ClientMsg /
// ServerMsg (one message per binary frame) and, on the same port, plain HTTP GETs of the symbol file listing, the
// zipped CSV symbol files and the file-name corrections. It keeps users, accounts, contracts with a price each,
// orders, fills and positions, and answers from them. A closing fill's realised P&L goes into the account's balance, sent
// with the fill as its account summary (mended: the balance stayed as it was).
using System.Collections.Concurrent;
using System.IO.Compression;
using System.Net;
using System.Net.Sockets;
using System.Net.WebSockets;
using System.Security.Cryptography;
using System.Text;
using Historical2;
using MarketData2;
using Metadata2;
using Order2;
using ProtoBuf.Meta;
using TradeRouting2;
using TradingAccount2;
using TradingSession2;
using UserSession2;
using WebAPI2;
using Order = Order2.Order;
using OrderStatus = Order2.OrderStatus;
using Quote = MarketData2.Quote;
using SharedOrderStatus = Shared1.OrderStatus.Status;
using SharedTransactionStatus = Shared1.TransactionStatus.Status;
using TransactionStatus = Order2.TransactionStatus;

namespace QUAREVIAServer;

/// <summary>A contract the server lists: its metadata, the symbol file row it stands in, and its current price.</summary>
public sealed class ServerContract
{
    public ContractMetadata Metadata { get; init; }
    public string Root { get; init; }
    public int Nearby { get; init; }
    public string Exchange { get; init; }
    public double Price { get; set; }
}

public sealed class QUAREVIATestServer : IDisposable
{
    public static readonly DateTime BaseTime = new(2020, 1, 1, 0, 0, 0, DateTimeKind.Utc);
    public const string User = "trader", Password = "secret";
    public const int AccountId = 1001;
    public const int SessionInfoId = 7;

    private readonly TcpListener listener;
    private readonly CancellationTokenSource cts = new();
    private readonly RuntimeTypeModel model;
    private readonly ConcurrentDictionary<Session, byte> sessions = new();
    private readonly object tradingLock = new();
    private readonly Dictionary<string, OrderStatus> orders = new();
    private readonly Dictionary<uint, (double qty, double avgPrice)> positions = new();
    private int orderCounter, tradeCounter;
    private double balance = 100000;

    public QUAREVIATestServer()
    {
        this.model = RuntimeTypeModel.Create();
        this.model.UseImplicitZeroDefaults = false;
        this.Contracts = new List<ServerContract>
        {
            NewContract(1, "F.US.EPZ25", "EP", 1, "XCME", "E-mini S&P 500 Dec 25", "Z25", 0.01, 0.25, 12.5, 6000),
            NewContract(2, "F.US.EPH26", "EP", 2, "XCME", "E-mini S&P 500 Mar 26", "H26", 0.01, 0.25, 12.5, 6050),
            NewContract(3, "F.US.CLEF26", "CLE", 1, "XNYM", "Crude Oil Jan 26", "F26", 0.01, 0.01, 10, 60),
        };
        this.listener = new TcpListener(IPAddress.Loopback, 0);
        this.listener.Start();
        this.Port = ((IPEndPoint)this.listener.LocalEndpoint).Port;
        _ = Task.Run(this.AcceptLoop);
    }

    public int Port { get; }
    public string WebSocketUrl => $"ws://localhost:{this.Port}/"; // by host name, as ExchangeServers.LocalServer.WsUrl says why
    public string HttpUrl => $"http://127.0.0.1:{this.Port}";
    public List<ServerContract> Contracts { get; }

    /// <summary>Every ClientMsg received, in order (what the client sent).</summary>
    public ConcurrentQueue<ClientMsg> Received { get; } = new();

    private static ServerContract NewContract(uint id, string symbol, string root, int nearby, string exchange, string title,
        string maturity, double scale, double tickSize, double tickValue, double price) => new()
    {
        Root = root, Nearby = nearby, Exchange = exchange, Price = price,
        Metadata = new ContractMetadata
        {
            ContractId = id, ContractSymbol = symbol, Title = title, Description = title, CorrectPriceScale = scale,
            TickSize = tickSize, TickValue = tickValue, Currency = "USD", SessionInfoId = SessionInfoId,
            MaturityMonthYear = maturity, ShortInstrumentGroupName = root, CfiCode = "FFICSX",
            TradeSizeIncrement = new Quarevia.Decimal { Significand = 1, Exponent = 0 },
            LastTradingDate = (long)(DateTime.UtcNow.Date.AddDays(90 * nearby) - BaseTime).TotalMilliseconds,
        }
    };

    private static long Ms(DateTime time) => (long)(time - BaseTime).TotalMilliseconds;
    private static Quarevia.Decimal Dec(double value) => new() { Significand = (long)Math.Round(value * 1000), Exponent = -3 };
    private static double ToDouble(Quarevia.Decimal value) => value == null ? 0 : value.Significand * Math.Pow(10, value.Exponent);
    private long Scaled(ServerContract c, double price) => (long)Math.Round(price / c.Metadata.CorrectPriceScale);
    private double Bid(ServerContract c) => c.Price - c.Metadata.TickSize;
    private double Ask(ServerContract c) => c.Price + c.Metadata.TickSize;

    // ---------------------------------------------------------------- transport

    private async Task AcceptLoop()
    {
        while (!this.cts.IsCancellationRequested)
        {
            TcpClient client;
            try { client = await this.listener.AcceptTcpClientAsync(this.cts.Token); }
            catch { return; }
            _ = Task.Run(() => this.Serve(client));
        }
    }

    private async Task Serve(TcpClient client)
    {
        using (client)
        {
            var stream = client.GetStream();
            var head = ReadHead(stream);
            if (head == null)
                return;
            var lines = head.Split("\r\n");
            var path = lines[0].Split(' ')[1];
            var headers = lines.Skip(1).Where(l => l.Contains(':'))
                .ToDictionary(l => l[..l.IndexOf(':')].Trim().ToLowerInvariant(), l => l[(l.IndexOf(':') + 1)..].Trim());

            if (!headers.TryGetValue("sec-websocket-key", out var key))
            {
                this.ServeHttp(stream, path);
                return;
            }

            var accept = Convert.ToBase64String(SHA1.HashData(Encoding.ASCII.GetBytes(key + "258EAFA5-E914-47DA-95CA-C5AB0DC85B11")));
            var reply = "HTTP/1.1 101 Switching Protocols\r\nUpgrade: websocket\r\nConnection: Upgrade\r\n" +
                        $"Sec-WebSocket-Accept: {accept}\r\n\r\n";
            stream.Write(Encoding.ASCII.GetBytes(reply));

            var socket = WebSocket.CreateFromStream(stream, new WebSocketCreationOptions { IsServer = true });
            var session = new Session(socket, this.model);
            this.sessions[session] = 0;
            try
            {
                var buffer = new byte[64 * 1024];
                using var message = new MemoryStream();
                while (socket.State == WebSocketState.Open && !this.cts.IsCancellationRequested)
                {
                    var result = await socket.ReceiveAsync(buffer, this.cts.Token);
                    if (result.MessageType == WebSocketMessageType.Close)
                        break;
                    message.Write(buffer, 0, result.Count);
                    if (!result.EndOfMessage)
                        continue;

                    message.Position = 0;
                    var msg = (ClientMsg)this.model.Deserialize(message, null, typeof(ClientMsg));
                    message.SetLength(0);
                    this.Received.Enqueue(msg);
                    this.Handle(session, msg);
                }
            }
            catch
            {
                // the client went away
            }
            finally
            {
                this.sessions.TryRemove(session, out _);
            }
        }
    }

    private static string ReadHead(NetworkStream stream)
    {
        var bytes = new List<byte>();
        while (bytes.Count < 16384)
        {
            int b = stream.ReadByte();
            if (b < 0)
                return null;
            bytes.Add((byte)b);
            if (bytes.Count >= 4 && bytes[^1] == '\n' && bytes[^2] == '\r' && bytes[^3] == '\n' && bytes[^4] == '\r')
                return Encoding.ASCII.GetString(bytes.ToArray());
        }
        return null;
    }

    private sealed class Session
    {
        private readonly WebSocket socket;
        private readonly RuntimeTypeModel model;
        private readonly object sendLock = new();

        public Session(WebSocket socket, RuntimeTypeModel model)
        {
            this.socket = socket;
            this.model = model;
        }

        public bool LoggedOn { get; set; }

        public void Send(ServerMsg msg)
        {
            using var stream = new MemoryStream();
            this.model.Serialize(stream, msg);
            lock (this.sendLock)
            {
                if (this.socket.State == WebSocketState.Open)
                    this.socket.SendAsync(stream.ToArray(), WebSocketMessageType.Binary, true, CancellationToken.None).GetAwaiter().GetResult();
            }
        }
    }

    // ---------------------------------------------------------------- HTTP: symbol files

    private void ServeHttp(NetworkStream stream, string path)
    {
        while (path.Contains("//"))
            path = path.Replace("//", "/");

        byte[] body;
        string type;
        int status = 200;
        if (path == "/misc/quarevia/symbols_v2/")
        {
            var files = this.Contracts.Select(c => c.Exchange).Distinct()
                .Select(e => $"{{\"name\":\"MDXME_{e}.zip\",\"type\":\"file\",\"mtime\":\"{DateTime.UtcNow:yyyy-MM-ddTHH:mm:ssZ}\",\"size\":{this.SymbolFile(e).Length}}}");
            body = Encoding.UTF8.GetBytes("[" + string.Join(",", files) + "]");
            type = "application/json";
        }
        else if (path.StartsWith("/misc/quarevia/symbols_v2/MDXME_") && path.EndsWith(".zip"))
        {
            var exchange = path["/misc/quarevia/symbols_v2/MDXME_".Length..^4];
            body = this.SymbolFile(exchange);
            type = "application/zip";
            if (body.Length == 0)
                status = 404;
        }
        else if (path == "/misc/quarevia/allowedSymbolsFilesCorrection.yaml")
        {
            body = Encoding.UTF8.GetBytes("items: []\n");
            type = "text/yaml";
        }
        else
        {
            body = Encoding.UTF8.GetBytes("not found");
            type = "text/plain";
            status = 404;
        }

        var head = $"HTTP/1.1 {status} {(status == 200 ? "OK" : "Not Found")}\r\nContent-Type: {type}\r\nContent-Length: {body.Length}\r\nConnection: close\r\n\r\n";
        stream.Write(Encoding.ASCII.GetBytes(head));
        stream.Write(body);
    }

    /// <summary>The zipped CSV of an exchange's contracts, in the columns the symbol search reads.</summary>
    private byte[] SymbolFile(string exchange)
    {
        var rows = this.Contracts.Where(c => c.Exchange == exchange).ToList();
        if (rows.Count == 0)
            return Array.Empty<byte>();

        var csv = new StringBuilder("OperatingMIC,TechnicalType,BusinessSubType,QUAREVIASymbol,Description,ExpirationDateTime,Underlying,QUAREVIASeries\r\n");
        foreach (var c in rows)
        {
            var expiration = BaseTime.AddMilliseconds(c.Metadata.LastTradingDate).ToString("yyyy-MM-dd");
            csv.Append($"{exchange},Future,Future,{c.Metadata.ContractSymbol},{c.Metadata.Description},{expiration},,{c.Root}\r\n");
        }

        using var zipStream = new MemoryStream();
        using (var zip = new ZipArchive(zipStream, ZipArchiveMode.Create, true))
        {
            using var entry = new StreamWriter(zip.CreateEntry($"MDXME_{exchange}.csv").Open(), new UTF8Encoding(false));
            entry.Write(csv.ToString());
        }
        return zipStream.ToArray();
    }

    // ---------------------------------------------------------------- messages

    private void Handle(Session session, ClientMsg msg)
    {
        if (msg.Logon != null)
        {
            bool ok = msg.Logon.UserName == User && msg.Logon.Password == Password;
            session.LoggedOn = ok;
            session.Send(new ServerMsg
            {
                LogonResult = new LogonResult
                {
                    result_code = ok ? 0u : 101u,
                    BaseTime = BaseTime.ToString("yyyy-MM-dd'T'HH:mm:ss"),
                    TextMessage = ok ? "Logged on" : "Wrong user name or password",
                }
            });
            return;
        }

        if (msg.Ping != null)
            session.Send(new ServerMsg { Pong = new Pong { Token = msg.Ping.Token, PingUtcTime = msg.Ping.PingUtcTime, PongUtcTime = Ms(DateTime.UtcNow) } });

        if (!session.LoggedOn)
            return;

        if (msg.Logoff != null)
        {
            session.Send(new ServerMsg { LoggedOff = new LoggedOff { logoff_reason = (uint)LoggedOff.LogoffReason.LogoffReasonByRequest } });
            session.LoggedOn = false;
            return;
        }

        foreach (var request in msg.InformationRequests)
            session.Send(new ServerMsg { InformationReports = { this.Inform(request) } });

        foreach (var subscription in msg.TradeSubscriptions)
            this.Subscribe(session, subscription);

        foreach (var subscription in msg.MarketDataSubscriptions)
            this.SubscribeMarketData(session, subscription);

        foreach (var request in msg.TimeBarRequests)
            this.SendBars(session, request);

        foreach (var request in msg.TimeAndSalesRequests)
            this.SendTimeAndSales(session, request);

        foreach (var request in msg.OrderRequests)
            this.Trade(session, request);
    }

    private InformationReport Inform(InformationRequest request)
    {
        var report = new InformationReport { Id = request.Id, IsReportComplete = true };
        if (request.AccountsRequest != null)
        {
            var series = new SalesSeries { Number = "S1", Name = "Demo series" };
            series.Accounts.Add(new TradingAccount2.Account { AccountId = AccountId, Name = "Demo " + AccountId, BrokerageAccountId = "B" + AccountId });
            var brokerage = new Brokerage { Id = 1, Name = "Demo brokerage" };
            brokerage.SalesSeries.Add(series);
            report.AccountsReport = new AccountsReport();
            report.AccountsReport.Brokerages.Add(brokerage);
        }
        else if (request.CurrencyRatesRequest != null)
        {
            var rates = new BrokerageCurrencyRates { BrokerageId = 1 };
            rates.CurrencyRates.Add(new CurrencyRate { Currency = "USD", Rate = 1, DecimalPlaces = 2 });
            rates.CurrencyRates.Add(new CurrencyRate { Currency = "JPY", Rate = 0.0067, DecimalPlaces = 0 });
            report.CurrencyRatesReport = new CurrencyRatesReport();
            report.CurrencyRatesReport.BrokerageCurrencyRates.Add(rates);
        }
        else if (request.SymbolResolutionRequest != null)
        {
            var contract = this.Resolve(request.SymbolResolutionRequest.Symbol);
            if (contract == null)
                return Fail(report, "Symbol not found: " + request.SymbolResolutionRequest.Symbol);
            report.SymbolResolutionReport = new SymbolResolutionReport { ContractMetadata = contract.Metadata };
        }
        else if (request.SessionInformationRequest != null)
        {
            if (request.SessionInformationRequest.SessionInfoId != SessionInfoId)
                return Fail(report, "Unknown session");
            report.SessionInformationReport = this.SessionReport();
        }
        else if (request.ContributorMetadataRequest != null)
        {
            report.ContributorMetadataReport = new ContributorMetadataReport();
        }
        else if (request.HistoricalOrdersRequest != null)
        {
            report.HistoricalOrdersReport = new HistoricalOrdersReport();
            lock (this.tradingLock)
                report.HistoricalOrdersReport.OrderStatuses.AddRange(this.orders.Values.Select(o => Copy(o, false)));
        }
        else
        {
            return Fail(report, "Request is not supported");
        }
        return report;
    }

    private static InformationReport Fail(InformationReport report, string text)
    {
        report.status_code = (uint)InformationReport.StatusCode.StatusCodeFailure;
        report.TextMessage = text;
        return report;
    }

    /// <summary>"ROOT?n" is the n-th nearest contract of the root; any other text names a contract.</summary>
    private ServerContract Resolve(string symbol)
    {
        var mark = symbol.LastIndexOf('?');
        if (mark > 0 && int.TryParse(symbol[(mark + 1)..], out var nearby))
        {
            var root = symbol[..mark];
            return this.Contracts.FirstOrDefault(c => "F.US." + c.Root == root && c.Nearby == nearby);
        }
        return this.Contracts.FirstOrDefault(c => c.Metadata.ContractSymbol == symbol);
    }

    private SessionInformationReport SessionReport()
    {
        var day = new SessionDay
        {
            PreOpenOffset = (long)TimeSpan.FromHours(13).TotalMilliseconds,
            OpenOffset = (long)TimeSpan.FromHours(13.5).TotalMilliseconds,
            CloseOffset = (long)TimeSpan.FromHours(20).TotalMilliseconds,
            PostCloseOffset = (long)TimeSpan.FromHours(21).TotalMilliseconds,
        };
        day.DaysOfWeeks.AddRange(new[] { TradingSession2.DayOfWeek.DayOfWeekMonday, TradingSession2.DayOfWeek.DayOfWeekTuesday,
            TradingSession2.DayOfWeek.DayOfWeekWednesday, TradingSession2.DayOfWeek.DayOfWeekThursday, TradingSession2.DayOfWeek.DayOfWeekFriday });
        var schedule = new SessionSchedule { Name = "Regular" };
        schedule.SessionDays.Add(day);
        var segment = new SessionSegment { FromUtcTime = 0, ToUtcTime = Ms(DateTime.UtcNow.AddYears(10)) };
        segment.SessionSchedules.Add(schedule);
        segment.DailyHolidays.Add(new SessionHoliday { HolidayName = "Christmas", HolidayDate = Ms(new DateTime(DateTime.UtcNow.Year, 12, 25, 0, 0, 0, DateTimeKind.Utc)) });
        var report = new SessionInformationReport { SessionInfoId = SessionInfoId };
        report.SessionSegments.Add(segment);
        return report;
    }

    private void Subscribe(Session session, TradeSubscription subscription)
    {
        if (!subscription.Subscribe)
            return;

        var scopes = subscription.SubscriptionScopes ?? Array.Empty<uint>();
        var reply = new ServerMsg();
        reply.TradeSubscriptionStatuses.Add(new TradeSubscriptionStatus { Id = subscription.Id, status_code = 0 });
        lock (this.tradingLock)
        {
            if (scopes.Contains((uint)SubscriptionScope.Orders))
            {
                foreach (var order in this.orders.Values.Where(o => o.Status == (uint)SharedOrderStatus.Working))
                {
                    var snapshot = Copy(order, true);
                    snapshot.SubscriptionIds.Add(subscription.Id);
                    reply.OrderStatuses.Add(snapshot);
                }
            }
            if (scopes.Contains((uint)SubscriptionScope.Positions))
            {
                foreach (var contractId in this.positions.Keys.ToList())
                {
                    var status = this.PositionStatusOf(contractId, true);
                    status.SubscriptionIds.Add(subscription.Id);
                    reply.PositionStatuses.Add(status);
                }
            }
        }
        if (subscription.AccountSummaryParameters != null)
            reply.AccountSummaryStatuses.Add(new AccountSummaryStatus { AccountId = AccountId, Currency = "USD", CurrentBalance = this.balance });
        reply.TradeSnapshotCompletions.Add(new TradeSnapshotCompletion { SubscriptionId = subscription.Id, SubscriptionScopes = scopes });
        session.Send(reply);
    }

    private void SubscribeMarketData(Session session, MarketDataSubscription subscription)
    {
        var contract = this.Contracts.FirstOrDefault(c => c.Metadata.ContractId == subscription.ContractId);
        var reply = new ServerMsg();
        if (contract == null)
        {
            reply.MarketDataSubscriptionStatuses.Add(new MarketDataSubscriptionStatus
            {
                ContractId = subscription.ContractId,
                status_code = (uint)MarketDataSubscriptionStatus.StatusCode.StatusCodeInvalidParams,
                Details = new Shared1.Text { text = "Unknown contract" },
            });
            session.Send(reply);
            return;
        }

        reply.MarketDataSubscriptionStatuses.Add(new MarketDataSubscriptionStatus
        {
            ContractId = subscription.ContractId,
            status_code = (uint)MarketDataSubscriptionStatus.StatusCode.StatusCodeSuccess,
            Details = new Shared1.Text { text = string.Empty },
        });
        if (subscription.level != (uint)MarketDataSubscription.Level.LevelNone)
        {
            var data = new RealTimeMarketData { ContractId = contract.Metadata.ContractId, IsSnapshot = true };
            var now = Ms(DateTime.UtcNow);
            data.Quotes.Add(new Quote { type = (uint)Quote.Type.TypeBestbid, ScaledPrice = this.Scaled(contract, this.Bid(contract)), Volume = Dec(12), QuoteUtcTime = now });
            data.Quotes.Add(new Quote { type = (uint)Quote.Type.TypeBestask, ScaledPrice = this.Scaled(contract, this.Ask(contract)), Volume = Dec(9), QuoteUtcTime = now });
            data.Quotes.Add(new Quote { type = (uint)Quote.Type.TypeTrade, ScaledPrice = this.Scaled(contract, contract.Price), Volume = Dec(2), QuoteUtcTime = now });
            reply.RealTimeMarketDatas.Add(data);
        }
        session.Send(reply);
    }

    /// <summary>Bars of the requested unit over the requested time, newest first, their prices a walk around the
    /// contract's price.</summary>
    private void SendBars(Session session, TimeBarRequest request)
    {
        if (request.request_type != 1 || request.TimeBarParameters == null)
            return;

        var p = request.TimeBarParameters;
        var contract = this.Contracts.FirstOrDefault(c => c.Metadata.ContractId == p.ContractId);
        var report = new TimeBarReport { RequestId = request.RequestId, IsReportComplete = true };
        if (contract == null)
        {
            report.StatusCode = (uint)BarReportStatusCode.BarReportStatusCodeNotFound;
            report.Details = new Shared1.Text { text = "Unknown contract" };
            session.Send(new ServerMsg { TimeBarReports = { report } });
            return;
        }

        var step = p.bar_unit switch
        {
            8 => TimeSpan.FromMinutes(1),
            7 => TimeSpan.FromHours(1),
            6 => TimeSpan.FromDays(1),
            _ => TimeSpan.Zero,
        };
        if (step == TimeSpan.Zero)
        {
            report.StatusCode = (uint)BarReportStatusCode.BarReportStatusCodeInvalidParams;
            report.Details = new Shared1.Text { text = "Bar unit is not supported" };
            session.Send(new ServerMsg { TimeBarReports = { report } });
            return;
        }

        step *= Math.Max(1, p.UnitNumber);
        var from = BaseTime.AddMilliseconds(p.FromUtcTime);
        var to = BaseTime.AddMilliseconds(Math.Min(p.ToUtcTime, Ms(DateTime.UtcNow)));
        var start = new DateTime(from.Ticks - from.Ticks % step.Ticks, DateTimeKind.Utc);
        var bars = new List<TimeBar>();
        for (var t = start; t < to && bars.Count < 5000; t += step)
        {
            var i = (t - BaseTime).Ticks / step.Ticks;
            var open = contract.Price + contract.Metadata.TickSize * (i % 7 - 3);
            var close = open + contract.Metadata.TickSize * (i % 3 - 1);
            bars.Add(new TimeBar
            {
                BarUtcTime = Ms(t),
                ScaledOpenPrice = this.Scaled(contract, open),
                ScaledClosePrice = this.Scaled(contract, close),
                ScaledHighPrice = this.Scaled(contract, Math.Max(open, close) + contract.Metadata.TickSize),
                ScaledLowPrice = this.Scaled(contract, Math.Min(open, close) - contract.Metadata.TickSize),
                Volume = Dec(100 + i % 50),
                OpenInterest = Dec(1000),
            });
        }
        bars.Reverse();
        report.StatusCode = (uint)BarReportStatusCode.BarReportStatusCodeSuccess;
        report.TimeBars.AddRange(bars);
        session.Send(new ServerMsg { TimeBarReports = { report } });
    }

    /// <summary>One trade (level 1) or one best bid and ask (level 3) per minute of the requested time, newest first.</summary>
    private void SendTimeAndSales(Session session, TimeAndSalesRequest request)
    {
        if (request.request_type != 1 || request.TimeAndSalesParameters == null)
            return;

        var p = request.TimeAndSalesParameters;
        var contract = this.Contracts.FirstOrDefault(c => c.Metadata.ContractId == p.ContractId);
        var report = new TimeAndSalesReport { RequestId = request.RequestId, IsReportComplete = true };
        if (contract == null)
        {
            report.result_code = (uint)TimeAndSalesReport.ResultCode.ResultCodeNotFound;
            report.Details = new Shared1.Text { text = "Unknown contract" };
            session.Send(new ServerMsg { TimeAndSalesReports = { report } });
            return;
        }

        var quotes = new List<Quote>();
        var to = Math.Min(p.ToUtcTime, Ms(DateTime.UtcNow));
        for (long t = p.FromUtcTime - p.FromUtcTime % 60000 + 60000; t <= to && quotes.Count < 10000; t += 60000)
        {
            var price = contract.Price + contract.Metadata.TickSize * ((t / 60000) % 5 - 2);
            if (p.level == 3)
            {
                quotes.Add(new Quote { type = (uint)Quote.Type.TypeBestbid, ScaledPrice = this.Scaled(contract, price - contract.Metadata.TickSize), Volume = Dec(5), QuoteUtcTime = t });
                quotes.Add(new Quote { type = (uint)Quote.Type.TypeBestask, ScaledPrice = this.Scaled(contract, price + contract.Metadata.TickSize), Volume = Dec(6), QuoteUtcTime = t });
            }
            else
            {
                quotes.Add(new Quote
                {
                    type = (uint)Quote.Type.TypeTrade, ScaledPrice = this.Scaled(contract, price), Volume = Dec(1 + (t / 60000) % 4), QuoteUtcTime = t,
                    sales_condition = (uint)((t / 60000) % 2 == 0 ? Quote.SalesCondition.SalesConditionBuySideAggressor : Quote.SalesCondition.SalesConditionSellSideAggressor),
                });
            }
        }
        quotes.Reverse();
        report.result_code = (uint)TimeAndSalesReport.ResultCode.ResultCodeSuccess;
        report.Quotes.AddRange(quotes);
        session.Send(new ServerMsg { TimeAndSalesReports = { report } });
    }

    // ---------------------------------------------------------------- trading

    private void Trade(Session session, OrderRequest request)
    {
        var reply = new ServerMsg();
        lock (this.tradingLock)
        {
            if (request.NewOrder?.Order is { } order)
                this.Place(reply, request.RequestId, order);
            else if (request.NewCompoundOrder?.CompoundOrder is { } compound)
            {
                foreach (var entry in compound.CompoundOrderEntries.Where(e => e.Order != null))
                    this.Place(reply, request.RequestId, entry.Order);
            }
            else if (request.ModifyOrder is { } modify)
            {
                if (!this.orders.TryGetValue(modify.OrderId, out var status) || status.Status != (uint)SharedOrderStatus.Working)
                    Reject(reply, request.RequestId, "Order is not working");
                else
                {
                    status.Order.ClOrderId = modify.ClOrderId;
                    if (modify.Qty != null) status.Order.Qty = modify.Qty;
                    if (modify.ScaledLimitPrice != 0) status.Order.ScaledLimitPrice = modify.ScaledLimitPrice;
                    if (modify.ScaledStopPrice != 0) status.Order.ScaledStopPrice = modify.ScaledStopPrice;
                    status.RemainingQty = status.Order.Qty;
                    this.Transaction(status, SharedTransactionStatus.AckModify, null, 0, 0);
                    reply.OrderStatuses.Add(Copy(status, false));
                }
            }
            else if (request.CancelOrder is { } cancel)
            {
                if (!this.orders.TryGetValue(cancel.OrderId, out var status) || status.Status != (uint)SharedOrderStatus.Working)
                    Reject(reply, request.RequestId, "Order is not working");
                else
                {
                    status.Order.ClOrderId = cancel.ClOrderId;
                    status.Status = (uint)SharedOrderStatus.Cancelled;
                    this.Transaction(status, SharedTransactionStatus.AckCancel, null, 0, 0);
                    reply.OrderStatuses.Add(Copy(status, false));
                }
            }
            else
                Reject(reply, request.RequestId, "Request is not supported");
        }
        this.Broadcast(reply);
    }

    private void Place(ServerMsg reply, uint requestId, Order order)
    {
        var contract = this.Contracts.FirstOrDefault(c => c.Metadata.ContractId == order.ContractId);
        double qty = ToDouble(order.Qty);
        if (order.AccountId != AccountId || contract == null || qty <= 0)
        {
            Reject(reply, requestId, order.AccountId != AccountId ? "Unknown account" : contract == null ? "Unknown contract" : "Wrong quantity");
            return;
        }

        var id = "O" + Interlocked.Increment(ref this.orderCounter);
        var status = new OrderStatus
        {
            OrderId = id, ChainOrderId = id, AccountId = order.AccountId, Order = order, Status = (uint)SharedOrderStatus.Working,
            RemainingQty = order.Qty, FillQty = Dec(0),
        };
        status.ContractMetadatas.Add(contract.Metadata);
        this.orders[id] = status;
        this.Transaction(status, SharedTransactionStatus.AckPlace, null, 0, 0);

        bool buy = order.side == (uint)Order.Side.SideBuy;
        double marketPrice = buy ? this.Ask(contract) : this.Bid(contract);
        double limit = order.ScaledLimitPrice * contract.Metadata.CorrectPriceScale;
        bool fills = order.order_type == (uint)Order.OrderType.OrderTypeMkt
                     || (order.order_type == (uint)Order.OrderType.OrderTypeLmt && (buy ? limit >= marketPrice : limit <= marketPrice));
        if (fills)
        {
            status.Status = (uint)SharedOrderStatus.Filled;
            status.FillQty = order.Qty;
            status.RemainingQty = Dec(0);
            status.ScaledAvgFillPrice = this.Scaled(contract, marketPrice);
            this.Transaction(status, SharedTransactionStatus.Fill, contract, qty, marketPrice);
            this.AddFill(contract, buy ? qty : -qty, marketPrice);
            reply.OrderStatuses.Add(Copy(status, false));
            reply.PositionStatuses.Add(this.PositionStatusOf(contract.Metadata.ContractId, false));
            reply.AccountSummaryStatuses.Add(new AccountSummaryStatus { AccountId = AccountId, Currency = "USD", CurrentBalance = this.balance });
        }
        else
            reply.OrderStatuses.Add(Copy(status, false));
    }

    private void Transaction(OrderStatus status, SharedTransactionStatus kind, ServerContract contract, double qty, double price)
    {
        var now = DateTime.UtcNow;
        status.StatusUtcTimestamp = now;
        var transaction = new TransactionStatus { Status = (uint)kind, TransUtcTimestamp = now };
        if (kind == SharedTransactionStatus.Fill)
        {
            transaction.FillQty = Dec(qty);
            transaction.ScaledFillPrice = this.Scaled(contract, price);
            transaction.Trades.Add(new Order2.Trade
            {
                TradeId = "T" + Interlocked.Increment(ref this.tradeCounter), Qty = Dec(qty), ScaledPrice = this.Scaled(contract, price),
                TradeUtcTimestamp = now,
            });
        }
        status.TransactionStatuses.Add(transaction);
    }

    private void AddFill(ServerContract contract, double signedQty, double price)
    {
        var id = contract.Metadata.ContractId;
        this.positions.TryGetValue(id, out var position);
        if (position.qty != 0 && Math.Sign(position.qty) != Math.Sign(signedQty))
            this.balance += Math.Min(Math.Abs(position.qty), Math.Abs(signedQty)) * Math.Sign(position.qty) * (price - position.avgPrice) / contract.Metadata.TickSize * contract.Metadata.TickValue;
        double qty = position.qty + signedQty;
        double avg = Math.Sign(position.qty) == Math.Sign(signedQty) || position.qty == 0
            ? (position.qty * position.avgPrice + signedQty * price) / qty
            : Math.Sign(qty) == Math.Sign(position.qty) ? position.avgPrice : price;
        this.positions[id] = (qty, qty == 0 ? 0 : avg);
    }

    private PositionStatus PositionStatusOf(uint contractId, bool snapshot)
    {
        var (qty, avg) = this.positions[contractId];
        var status = new PositionStatus { AccountId = AccountId, ContractId = contractId, IsSnapshot = snapshot };
        status.OpenPositions.Add(new OpenPosition { Id = 1, Qty = Dec(Math.Abs(qty)), PriceCorrect = avg, IsShort = qty < 0 });
        return status;
    }

    private static void Reject(ServerMsg reply, uint requestId, string text) =>
        reply.OrderRequestRejects.Add(new OrderRequestReject { RequestId = requestId, TextMessage = text, Details = new Shared1.Text { text = text } });

    private static OrderStatus Copy(OrderStatus source, bool snapshot)
    {
        var copy = new OrderStatus
        {
            IsSnapshot = snapshot, Status = source.Status, OrderId = source.OrderId, ChainOrderId = source.ChainOrderId,
            StatusUtcTimestamp = source.StatusUtcTimestamp, FillQty = source.FillQty, RemainingQty = source.RemainingQty,
            ScaledAvgFillPrice = source.ScaledAvgFillPrice, AccountId = source.AccountId, Order = source.Order,
            CompoundOrderStructure = source.CompoundOrderStructure, FillCommission = source.FillCommission,
        };
        copy.TransactionStatuses.AddRange(source.TransactionStatuses);
        copy.ContractMetadatas.AddRange(source.ContractMetadatas);
        return copy;
    }

    private void Broadcast(ServerMsg msg)
    {
        foreach (var session in this.sessions.Keys.Where(s => s.LoggedOn))
            session.Send(msg);
    }

    public void Dispose()
    {
        this.cts.Cancel();
        this.listener.Stop();
    }
}
