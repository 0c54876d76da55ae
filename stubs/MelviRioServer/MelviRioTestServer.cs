// Stands in for: the MelviRio prop firm's login service and trading server. One HttpListener on 127.0.0.1 and a free
// port: POST /api/auth/token takes the JSON login (login, password) with the client-id header and answers the token
// and the allowed exchanges, with the trading socket address in the reply header; GET /ws upgrades to the trading
// WebSocket, whose binary frames carry protobuf ClientRequestMsg (in) and ServerResponseMsg (out): login by token,
// ping/pong, account list, orders and positions, order insert (accepted as submitted, with a server id and the
// contract's feed symbol), modify (mended: it was not answered, so a revised order timed out and kept its old
// price) and remove, cancel/flat, contracts by symbol or id. Balances and daily P/L are pushed after a
// successful login. A market order, and a limit order the price crosses (mended: it rested), fills at once at its
// contract's price (Prices, as fed): its fill report, the account's position, the P/L a closing fill realizes (ticks x
// tick value) in the balance and the day's P/L are pushed.
// Flat closes the account's positions of the asked contracts (all when none) that way; cancel removes its working
// orders.
using System.Collections.Concurrent;
using System.Net;
using System.Net.Sockets;
using System.Net.WebSockets;
using System.Text;
using System.Text.Json;
using System.Text.Json.Nodes;
using ProtoBuf;
using ProtoProtocol;

namespace MelviRioServer;

public sealed class MelviRioTestServer : IDisposable
{
    private readonly HttpListener listener = new();
    private readonly CancellationTokenSource stop = new();
    private readonly ConcurrentDictionary<WebSocket, SemaphoreSlim> sockets = new();
    private long nextServerId = 1000;

    public MelviRioTestServer(string login, string password, string clientId)
    {
        Login = login;
        Password = password;
        ClientId = clientId;
        var probe = new TcpListener(IPAddress.Loopback, 0);
        probe.Start();
        Port = ((IPEndPoint)probe.LocalEndpoint).Port;
        probe.Stop();
        listener.Prefixes.Add($"http://127.0.0.1:{Port}/");
        listener.Prefixes.Add($"http://localhost:{Port}/");
        listener.Start();
        _ = AcceptLoop();
    }

    public string Login { get; }
    public string Password { get; }
    public string ClientId { get; }
    public int Port { get; }
    public string AuthUrl => $"http://127.0.0.1:{Port}/api/auth/token";
    public string WsUrl => $"ws://localhost:{Port}/ws"; // by host name, as ExchangeServers.LocalServer.WsUrl says why
    public string Token { get; } = Guid.NewGuid().ToString("N");
    public string WsHeaderName { get; set; } = "X-Ws";
    public string[] Details { get; set; } = { "CME;CBOT", "NYMEX" };

    public List<AccountHeaderMsg> Accounts { get; } = new();
    public List<PositionInfoMsg> Positions { get; } = new();
    public List<ContractRespMsg> Contracts { get; } = new();
    public ConcurrentDictionary<long, OrderInfoMsg> Orders { get; } = new();
    /// <summary>The price a market order of the contract (by id) fills at.</summary>
    public ConcurrentDictionary<long, double> Prices { get; } = new();
    /// <summary>Reset, the answers to order inserts wait until it is set again, as a slow server's do.</summary>
    public ManualResetEventSlim OrderAnswers { get; } = new(true);
    private readonly ConcurrentDictionary<long, double> dailyPl = new();
    /// <summary>The last login request body the service got.</summary>
    public JsonNode LastLogin { get; private set; }

    private async Task AcceptLoop()
    {
        while (!stop.IsCancellationRequested)
        {
            HttpListenerContext context;
            try { context = await listener.GetContextAsync(); }
            catch { return; }
            _ = Task.Run(() => Serve(context));
        }
    }

    private async Task Serve(HttpListenerContext context)
    {
        try
        {
            if (context.Request.IsWebSocketRequest && context.Request.Url!.AbsolutePath == "/ws")
            {
                var ws = (await context.AcceptWebSocketAsync(null)).WebSocket;
                sockets[ws] = new SemaphoreSlim(1, 1);
                await ReceiveLoop(ws);
                return;
            }

            var response = context.Response;
            if (context.Request.HttpMethod == "POST" && context.Request.Url!.AbsolutePath == "/api/auth/token")
            {
                using var reader = new StreamReader(context.Request.InputStream);
                var body = JsonNode.Parse(await reader.ReadToEndAsync());
                LastLogin = body;
                string text;
                if (context.Request.Headers["X-Client-Id"] != ClientId)
                {
                    response.StatusCode = 403;
                    text = "Unknown client";
                }
                else if ((string)body?["login"] != Login || (string)body?["password"] != Password)
                {
                    response.StatusCode = 401;
                    text = "Invalid login or password";
                }
                else
                {
                    response.StatusCode = 200;
                    response.Headers[WsHeaderName] = WsUrl;
                    text = JsonSerializer.Serialize(new { token = Token, details = Details });
                }

                var bytes = Encoding.UTF8.GetBytes(text);
                response.ContentLength64 = bytes.Length;
                await response.OutputStream.WriteAsync(bytes);
            }
            else
            {
                response.StatusCode = 404;
            }

            response.Close();
        }
        catch
        {
            // the peer went away
        }
    }

    private async Task ReceiveLoop(WebSocket ws)
    {
        var buffer = new byte[64 * 1024];
        var message = new MemoryStream();
        try
        {
            while (ws.State == WebSocketState.Open)
            {
                var result = await ws.ReceiveAsync(buffer, CancellationToken.None);
                if (result.MessageType == WebSocketMessageType.Close)
                {
                    await ws.CloseOutputAsync(WebSocketCloseStatus.NormalClosure, string.Empty, CancellationToken.None);
                    break;
                }
                message.Write(buffer, 0, result.Count);
                if (!result.EndOfMessage)
                    continue;
                message.Position = 0;
                var request = Serializer.Deserialize<ClientRequestMsg>(message);
                message.SetLength(0);
                Handle(ws, request);
            }
        }
        catch
        {
            // connection ended
        }
        finally
        {
            sockets.TryRemove(ws, out _);
        }
    }

    private void Handle(WebSocket ws, ClientRequestMsg request)
    {
        if (request.LoginReq != null)
        {
            var ok = request.LoginReq.Token == Token;
            Send(ws, new ServerResponseMsg { LoginMsg = new LoginResponseMsg { Success = ok, Reason = ok ? string.Empty : "Invalid token" } });
            if (ok)
            {
                var balances = new ServerResponseMsg();
                foreach (var account in Accounts.Where(a => a.Balance != null))
                    balances.BalanceInfoes.Add(account.Balance);
                if (balances.BalanceInfoes.Count > 0)
                    Send(ws, balances);
                // The day's result per account: the P/L its fills realized on this server.
                var daily = new ServerResponseMsg();
                foreach (var account in Accounts)
                    daily.DailyPls.Add(new DailyPlRespMsg { AccNumber = account.accountNumber, DailyPl = dailyPl.GetValueOrDefault(account.accountNumber), DailyNetPl = dailyPl.GetValueOrDefault(account.accountNumber) });
                if (daily.DailyPls.Count > 0)
                    Send(ws, daily);
            }
        }

        if (request.Ping != null)
            Send(ws, new ServerResponseMsg { Pong = new PongMsg { Connected = true } });

        if (request.InfoReq != null)
        {
            var info = new InfoRespMsg { RequestId = request.InfoReq.RequestId };
            switch (request.InfoReq.Mode)
            {
                case InfoModeEnum.Account:
                    info.AccountLists.AddRange(Accounts);
                    break;
                case InfoModeEnum.OrdAndPos:
                    info.OrderLists.AddRange(Orders.Values);
                    break;
                case InfoModeEnum.Positions:
                    info.PositionLists.AddRange(Positions);
                    break;
            }
            Send(ws, new ServerResponseMsg { InfoMsg = info });
        }

        if (request.ContractReq != null)
        {
            // An unknown symbol or id is answered with the request's own fields and no contract id.
            var req = request.ContractReq;
            var contract = Contracts.FirstOrDefault(c => (!string.IsNullOrEmpty(req.FeedSymbol) && c.FeedSymbol == req.FeedSymbol) || (req.ContractId != 0 && c.ContractId == req.ContractId))
                ?? new ContractRespMsg { FeedSymbol = req.FeedSymbol, ContractId = 0 };
            Send(ws, new ServerResponseMsg { ContractMsg = contract });
        }

        foreach (var order in request.Orders)
        {
            if (order.OrderInsert != null)
            {
                var insert = order.OrderInsert;
                var info = new OrderInfoMsg
                {
                    AccNumber = insert.AccNumber,
                    ContractId = insert.ContractId,
                    FeedSymbol = Contracts.FirstOrDefault(c => c.ContractId == insert.ContractId)?.FeedSymbol,
                    OrgServerId = Interlocked.Increment(ref nextServerId),
                    SeqServerId = nextServerId,
                    SeqClientId = insert.SeqClientId,
                    OrderPrice = insert.Price,
                    OrderLimitPrice = insert.LimitPrice,
                    PendingQty = insert.Quantity,
                    OrderType = insert.OrderType,
                    OrderState = OrderInfoMsg.OrderStateEnum.Submitted,
                    SnapType = OrderInfoMsg.SnapTypeEnum.RealTime,
                };
                // a limit order its contract's price crosses fills at once, as a market order
                var marketable = insert.OrderType == OrderTypeEnum.Market || insert.OrderType == OrderTypeEnum.Limit && Prices.TryGetValue(insert.ContractId, out var price) && (insert.Quantity > 0 ? price <= insert.Price : price >= insert.Price);
                if (!Accounts.Any(a => a.accountNumber == insert.AccNumber))
                {
                    info.OrderState = OrderInfoMsg.OrderStateEnum.Error;
                    info.Reason = "Unknown account";
                }
                else if (!marketable)
                {
                    Orders[info.OrgServerId] = info;
                }
                var reply = new ServerResponseMsg();
                reply.OrderInfoes.Add(info);
                OrderAnswers.Wait();
                Send(ws, reply);
                if (info.OrderState == OrderInfoMsg.OrderStateEnum.Submitted && marketable)
                    Fill(ws, info);
            }

            if (order.OrderModify != null && Orders.TryGetValue(order.OrderModify.OrgServerId, out var changed))
            {
                // the order takes the request's quantity and prices under its new client id
                changed.PendingQty = order.OrderModify.Quantity;
                changed.OrderPrice = order.OrderModify.Price;
                changed.OrderLimitPrice = order.OrderModify.LimitPrice;
                changed.SeqClientId = order.OrderModify.NewSeqClientId;
                changed.SeqServerId = Interlocked.Increment(ref nextServerId);
                var reply = new ServerResponseMsg();
                reply.OrderInfoes.Add(changed);
                Send(ws, reply);
            }

            if (order.OrderRemove != null && Orders.TryRemove(order.OrderRemove.OrgServerId, out var removed))
                Cancel(ws, removed);
        }

        if (request.CancelFlatReq != null)
        {
            var req = request.CancelFlatReq;
            var contracts = req.ContractsIds ?? Array.Empty<long>();
            var result = new CancelFlatRespMsg { RequestId = req.RequestId, AccNumber = req.AccNumber };
            if (req.Action is CancelFlatReqMsg.ActionEnum.Cancel or CancelFlatReqMsg.ActionEnum.FlatCancel)
            {
                foreach (var order in Orders.Values.Where(o => o.AccNumber == req.AccNumber && (contracts.Length == 0 || contracts.Contains(o.ContractId))).ToList())
                    if (Orders.TryRemove(order.OrgServerId, out _))
                        Cancel(ws, order);
            }
            if (req.Action is CancelFlatReqMsg.ActionEnum.Flat or CancelFlatReqMsg.ActionEnum.FlatCancel)
            {
                PositionInfoMsg[] open;
                lock (Positions)
                    open = Positions.Where(p => p.AccNumber == req.AccNumber && p.OpenQuantity != 0 && (contracts.Length == 0 || contracts.Contains(p.ContractId))).ToArray();
                foreach (var position in open)
                {
                    if (!Prices.ContainsKey(position.ContractId))
                    {
                        result.Errors.Add(new CancelFlatErrorDetail { ContractId = position.ContractId, Error = "No price" });
                        continue;
                    }
                    // the position is flattened by a market order of its opposite quantity
                    var info = new OrderInfoMsg
                    {
                        AccNumber = req.AccNumber,
                        ContractId = position.ContractId,
                        FeedSymbol = position.FeedSymbol,
                        OrgServerId = Interlocked.Increment(ref nextServerId),
                        SeqServerId = nextServerId,
                        PendingQty = (int)-position.OpenQuantity,
                        OrderType = OrderTypeEnum.Market,
                        OrderState = OrderInfoMsg.OrderStateEnum.Submitted,
                        SnapType = OrderInfoMsg.SnapTypeEnum.RealTime,
                    };
                    var reply = new ServerResponseMsg();
                    reply.OrderInfoes.Add(info);
                    Send(ws, reply);
                    Fill(ws, info);
                }
            }
            Send(ws, new ServerResponseMsg { CancelFlatMsg = result });
        }
    }

    /// <summary>Reports a removed working order as cancelled.</summary>
    private void Cancel(WebSocket ws, OrderInfoMsg order)
    {
        order.OrderState = OrderInfoMsg.OrderStateEnum.Canceled;
        order.SeqServerId = Interlocked.Increment(ref nextServerId);
        var reply = new ServerResponseMsg();
        reply.OrderInfoes.Add(order);
        Send(ws, reply);
    }

    /// <summary>
    /// Fills a market order at its contract's price: the order's fill, the fill reports (a close of what it reduces, an
    /// open of what it adds), the position, and the realized P/L in the balance and the day's P/L.
    /// </summary>
    private void Fill(WebSocket ws, OrderInfoMsg order)
    {
        if (!Prices.TryGetValue(order.ContractId, out var price))
            return;
        var quantity = order.PendingQty;
        var contract = Contracts.FirstOrDefault(c => c.ContractId == order.ContractId)?.contractInfo;
        var tickWorth = contract == null || contract.TickSize == 0 ? 1 : contract.TickValue / contract.TickSize;
        var now = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds();
        var reply = new ServerResponseMsg();

        order.FilledQty = quantity;
        order.PendingQty = 0;
        order.AvgPrice = price;
        order.SeqServerId = Interlocked.Increment(ref nextServerId);
        reply.OrderInfoes.Add(order);

        PositionInfoMsg position;
        double realized = 0;
        lock (Positions)
        {
            position = Positions.FirstOrDefault(p => p.AccNumber == order.AccNumber && p.ContractId == order.ContractId);
            if (position == null)
                Positions.Add(position = new PositionInfoMsg { AccNumber = order.AccNumber, ContractId = order.ContractId, FeedSymbol = order.FeedSymbol, PositionId = Interlocked.Increment(ref nextServerId) });
            var old = position.OpenQuantity;
            var closed = Math.Sign(old) == -Math.Sign(quantity) ? Math.Sign(old) * Math.Min(Math.Abs(old), Math.Abs(quantity)) : 0;
            var opened = quantity + closed;
            if (closed != 0)
            {
                realized = closed * (price - position.OpenPrice) * tickWorth;
                reply.FillTradeReports.Add(new FillTradeReportMsg
                {
                    FillType = FillTradeReportMsg.FillTradeTypeEnum.Close, AccountId = order.AccNumber, PositionId = position.PositionId, OrderId = order.OrgServerId,
                    ContractId = order.ContractId, FeedSymbol = order.FeedSymbol, Quantity = (int)-closed, ExitUtc = now, OpenPrice = position.OpenPrice, ClosePrice = price, ConvertedGrossPL = realized
                });
            }
            if (opened != 0)
                reply.FillTradeReports.Add(new FillTradeReportMsg
                {
                    FillType = FillTradeReportMsg.FillTradeTypeEnum.Open, AccountId = order.AccNumber, PositionId = position.PositionId, OrderId = order.OrgServerId,
                    ContractId = order.ContractId, FeedSymbol = order.FeedSymbol, Quantity = (int)opened, EntryUtc = now, OpenPrice = price
                });
            var size = old + quantity;
            position.OpenPrice = size == 0 ? 0 : opened == 0 ? position.OpenPrice : Math.Sign(old) == Math.Sign(size) ? (old * position.OpenPrice + opened * price) / size : price;
            position.OpenQuantity = size;
            position.SnapType = PositionInfoMsg.SnapTypeEnum.RealTime;
            reply.PositionInfoes.Add(position);
        }

        var balance = Accounts.FirstOrDefault(a => a.accountNumber == order.AccNumber)?.Balance;
        if (balance != null && realized != 0)
        {
            balance.Balance += realized;
            reply.BalanceInfoes.Add(balance);
        }
        if (realized != 0)
        {
            var day = dailyPl.AddOrUpdate(order.AccNumber, realized, (_, pl) => pl + realized);
            reply.DailyPls.Add(new DailyPlRespMsg { AccNumber = order.AccNumber, DailyPl = day, DailyNetPl = day });
        }
        Send(ws, reply);
    }

    private void Send(WebSocket ws, ServerResponseMsg message)
    {
        using var stream = new MemoryStream();
        Serializer.Serialize(stream, message);
        var bytes = stream.ToArray();
        var gate = sockets.GetOrAdd(ws, _ => new SemaphoreSlim(1, 1));
        gate.Wait();
        try
        {
            if (ws.State == WebSocketState.Open)
                ws.SendAsync(bytes, WebSocketMessageType.Binary, true, CancellationToken.None).GetAwaiter().GetResult();
        }
        catch
        {
            // the peer went away
        }
        finally
        {
            gate.Release();
        }
    }

    public void Dispose()
    {
        stop.Cancel();
        foreach (var ws in sockets.Keys)
            ws.Abort();
        listener.Close();
    }
}
