// Stands in for: the MelviRio prop firm's login service and trading server. One HttpListener on 127.0.0.1 and a free
// port: POST /api/auth/token takes the JSON login (login, password) with the client-id header and answers the token
// and the allowed exchanges, with the trading socket address in the reply header; GET /ws upgrades to the trading
// WebSocket, whose binary frames carry protobuf ClientRequestMsg (in) and ServerResponseMsg (out): login by token,
// ping/pong, account list, orders and positions, order insert (accepted as submitted, with a server id) and remove,
// cancel/flat, contracts by symbol or id. Balances and daily P/L are pushed after a successful login.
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
                // The day's result per account: nothing is filled on this server, so it is zero.
                var daily = new ServerResponseMsg();
                foreach (var account in Accounts)
                    daily.DailyPls.Add(new DailyPlRespMsg { AccNumber = account.accountNumber });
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
                if (!Accounts.Any(a => a.accountNumber == insert.AccNumber))
                {
                    info.OrderState = OrderInfoMsg.OrderStateEnum.Error;
                    info.Reason = "Unknown account";
                }
                else
                {
                    Orders[info.OrgServerId] = info;
                }
                var reply = new ServerResponseMsg();
                reply.OrderInfoes.Add(info);
                Send(ws, reply);
            }

            if (order.OrderRemove != null && Orders.TryRemove(order.OrderRemove.OrgServerId, out var removed))
            {
                removed.OrderState = OrderInfoMsg.OrderStateEnum.Canceled;
                removed.SeqServerId = Interlocked.Increment(ref nextServerId);
                var reply = new ServerResponseMsg();
                reply.OrderInfoes.Add(removed);
                Send(ws, reply);
            }
        }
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
