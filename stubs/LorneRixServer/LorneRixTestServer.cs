// Stands in for: the futures broker the LorneRix vendor (044) connects to, on 127.0.0.1 and a free port.
// WebSocket (binary frames, one protobuf T4Proto.V1.Service.ClientMessage in / ServerMessage out each): login with
// firm, user and password; the REST token; account subscription (details, figures, positions); market-depth
// subscriptions (book snapshot, then published books, trades and session high/low); order submit (a full order update;
// market orders fill level by level against the book, each fill an order trade update with the order's status and
// filled volume so far; bracket legs are held, linked with the main order), revise and pull (status updates); a position's
// P/L (from its average open price and the price of the book it would close at) with each position change and book; heartbeat echo.
// REST (bearer token from the socket): /markets/exchanges, /markets/search, /markets/definition, /chart/tradehistory
// (the trades added, in US Central time) and /chart/barchart (those trades aggregated into bars of the asked period).
using System.Collections.Concurrent;
using System.Globalization;
using System.Net;
using System.Net.Sockets;
using System.Net.WebSockets;
using System.Security.Cryptography;
using System.Text;
using Google.Protobuf;
using Google.Protobuf.WellKnownTypes;
using Newtonsoft.Json;
using T4Proto.V1.Account;
using T4Proto.V1.Auth;
using T4Proto.V1.Common;
using T4Proto.V1.Market;
using T4Proto.V1.Orderrouting;
using T4Proto.V1.Service;

namespace LorneRixServer;

public sealed class LorneRixTestServer : IDisposable
{
    public sealed class Market
    {
        public string ExchangeId, ContractId, MarketId, Description;
        public int ContractType = 5; // Future
        public int ExpiryDate;
        public double MinPriceIncrement = 0.25, TickValue = 12.5;
        public int VolumeIncrement = 1, Numerator = 1, Denominator = 100;
        public readonly List<(decimal Price, int Volume)> Bids = new(), Offers = new();
    }

    public sealed record HistoryTrade(string MarketId, DateTime TimeCst, decimal Price, int Volume, string AggressorSide);

    public sealed class Order
    {
        public OrderUpdate Update;
    }

    private readonly TcpListener listener;
    private readonly CancellationTokenSource stop = new();
    private readonly string firm, user, password;
    private readonly ConcurrentDictionary<Session, byte> sessions = new();
    private readonly List<string> exchanges = new();
    private readonly Dictionary<string, Market> markets = new();
    private readonly List<HistoryTrade> trades = new();
    private readonly List<AccountDetails> accounts = new();
    private readonly Dictionary<string, double> balances = new();
    private readonly ConcurrentDictionary<string, Order> orders = new();
    private readonly ConcurrentDictionary<string, (int Buys, int Sells, decimal Cost)> positions = new();
    private readonly string token = Guid.NewGuid().ToString("N");
    private int nextId;

    public LorneRixTestServer(string firm, string user, string password)
    {
        this.firm = firm;
        this.user = user;
        this.password = password;
        listener = new TcpListener(IPAddress.Loopback, 0);
        listener.Start();
        Port = ((IPEndPoint)listener.LocalEndpoint).Port;
        _ = AcceptLoop();
    }

    public int Port { get; }
    public string RestUrl => $"http://127.0.0.1:{Port}/api";
    public string WebSocketUrl => $"ws://localhost:{Port}/v1"; // by host name, as ExchangeServers.LocalServer.WsUrl says why

    /// <summary>The client messages received, by payload kind, in order.</summary>
    public ConcurrentQueue<ClientMessage> Received { get; } = new();

    public void AddExchange(string exchangeId) { lock (markets) exchanges.Add(exchangeId); }

    public Market AddMarket(string exchangeId, string contractId, string marketId, string description, int expiryDate)
    {
        var market = new Market { ExchangeId = exchangeId, ContractId = contractId, MarketId = marketId, Description = description, ExpiryDate = expiryDate };
        lock (markets) markets[marketId] = market;
        return market;
    }

    public void AddTrade(string marketId, DateTime timeCst, decimal price, int volume, string aggressorSide)
    {
        lock (trades) trades.Add(new HistoryTrade(marketId, timeCst, price, volume, aggressorSide));
    }

    public void AddAccount(string accountId, string name, double balance)
    {
        lock (accounts)
        {
            accounts.Add(new AccountDetails { AccountId = accountId, AccountName = name, DisplayName = name, Firm = firm, OrderRouting = true });
            balances[accountId] = balance;
        }
    }

    public IReadOnlyCollection<Order> Orders => orders.Values.ToList();

    #region Publishing

    /// <summary>Sets the book of a market and sends it to its subscribers; returns how many got it.</summary>
    public int PublishDepth(string marketId, (decimal Price, int Volume)[] bids, (decimal Price, int Volume)[] offers)
    {
        var market = markets[marketId];
        lock (market)
        {
            market.Bids.Clear(); market.Bids.AddRange(bids);
            market.Offers.Clear(); market.Offers.AddRange(offers);
        }
        // The accounts' positions in the market are valued at the new book.
        foreach (var (key, position) in positions.Where(p => p.Key.EndsWith("/" + marketId)))
            foreach (var session in sessions.Keys.Where(s => s.Accounts))
                SendProfit(session, key[..key.LastIndexOf('/')], market, position);
        return Publish(marketId, new ServerMessage { MarketDepth = Depth(market) });
    }

    public int PublishTrade(string marketId, decimal price, int volume, BidOffer atBidOrOffer)
    {
        var market = markets[marketId];
        return Publish(marketId, new ServerMessage
        {
            MarketDepthTrade = new MarketDepthTrade
            {
                ExchangeId = market.ExchangeId, ContractId = market.ContractId, MarketId = marketId, Time = Timestamp.FromDateTime(DateTime.UtcNow),
                LastTradePrice = P(price), LastTradeVolume = volume, AtBidOrOffer = atBidOrOffer
            }
        });
    }

    public int PublishHighLow(string marketId, decimal open, decimal high, decimal low) =>
        Publish(marketId, new ServerMessage
        {
            MarketHighLow = new MarketHighLow { MarketId = marketId, OpenPrice = P(open), HighPrice = P(high), LowPrice = P(low), Time = Timestamp.FromDateTime(DateTime.UtcNow) }
        });

    private int Publish(string marketId, ServerMessage message)
    {
        var count = 0;
        foreach (var session in sessions.Keys.Where(s => s.Depth.ContainsKey(marketId)))
        {
            session.Send(message);
            count++;
        }
        return count;
    }

    private static Price P(decimal value) => new() { Value = value.ToString(CultureInfo.InvariantCulture) };

    private static decimal D(Price price) => price is null ? 0 : decimal.Parse(price.Value, CultureInfo.InvariantCulture);

    private static MarketDepth Depth(Market market)
    {
        var depth = new MarketDepth { ExchangeId = market.ExchangeId, ContractId = market.ContractId, MarketId = market.MarketId, Time = Timestamp.FromDateTime(DateTime.UtcNow) };
        lock (market)
        {
            depth.Bids.AddRange(market.Bids.Select(b => new MarketDepth.Types.DepthLine { Price = P(b.Price), Volume = b.Volume }));
            depth.Offers.AddRange(market.Offers.Select(o => new MarketDepth.Types.DepthLine { Price = P(o.Price), Volume = o.Volume }));
        }
        return depth;
    }

    #endregion

    #region WebSocket

    private sealed class Session
    {
        public WebSocket Socket;
        public readonly SemaphoreSlim SendLock = new(1, 1);
        public bool LoggedIn;
        public bool Accounts;
        public readonly ConcurrentDictionary<string, byte> Depth = new();

        public void Send(ServerMessage message)
        {
            var bytes = message.ToByteArray();
            SendLock.Wait();
            try
            {
                if (Socket.State == WebSocketState.Open)
                    Socket.SendAsync(bytes, WebSocketMessageType.Binary, true, CancellationToken.None).GetAwaiter().GetResult();
            }
            catch { }
            finally { SendLock.Release(); }
        }
    }

    private void OnClientMessage(Session session, ClientMessage message)
    {
        Received.Enqueue(message);
        switch (message.PayloadCase)
        {
            case ClientMessage.PayloadOneofCase.Heartbeat:
                session.Send(new ServerMessage { Heartbeat = new Heartbeat { Timestamp = message.Heartbeat.Timestamp } });
                break;

            case ClientMessage.PayloadOneofCase.LoginRequest:
                {
                    var login = message.LoginRequest;
                    session.LoggedIn = login.Firm == firm && login.Username == user && login.Password == password;
                    session.Send(new ServerMessage
                    {
                        LoginResponse = session.LoggedIn
                            ? new LoginResponse { Result = (int)LoginResult.Success, UserId = "user-" + user, SessionId = Guid.NewGuid().ToString("N") }
                            : new LoginResponse { Result = (int)LoginResult.Failed, ErrorMessage = "Invalid firm, user name or password" }
                    });
                    break;
                }

            case ClientMessage.PayloadOneofCase.AuthenticationTokenRequest:
                session.Send(new ServerMessage
                {
                    AuthenticationToken = session.LoggedIn
                        ? new AuthenticationToken { RequestId = message.AuthenticationTokenRequest.RequestId, Token = token, ExpireTime = DateTimeOffset.UtcNow.AddHours(1).ToUnixTimeSeconds() }
                        : new AuthenticationToken { RequestId = message.AuthenticationTokenRequest.RequestId, FailMessage = "Not logged in" }
                });
                break;

            case ClientMessage.PayloadOneofCase.AccountSubscribe:
                if (!session.LoggedIn) break;
                session.Accounts = true;
                lock (accounts)
                {
                    foreach (var details in accounts)
                    {
                        session.Send(new ServerMessage { AccountDetails = details });
                        session.Send(new ServerMessage { AccountUpdate = new AccountUpdate { AccountId = details.AccountId, Balance = balances[details.AccountId], Status = AccountStatus.Ok } });
                    }
                }
                break;

            case ClientMessage.PayloadOneofCase.MarketDepthSubscribe:
                {
                    var subscribe = message.MarketDepthSubscribe;
                    if (!session.LoggedIn || !markets.TryGetValue(subscribe.MarketId, out var market)) break;
                    if (subscribe.Buffer == (int)DepthBuffer.NoSubscription)
                    {
                        session.Depth.TryRemove(subscribe.MarketId, out _);
                        break;
                    }
                    // The book goes out once, on the first subscription; a changed subscription keeps the stream.
                    if (session.Depth.TryAdd(subscribe.MarketId, 0))
                        session.Send(new ServerMessage { MarketDepth = Depth(market) });
                    break;
                }

            case ClientMessage.PayloadOneofCase.OrderSubmit:
                if (session.LoggedIn) Submit(session, message.OrderSubmit);
                break;

            case ClientMessage.PayloadOneofCase.OrderRevise:
                if (!session.LoggedIn) break;
                foreach (var revise in message.OrderRevise.Revisions)
                {
                    if (!orders.TryGetValue(revise.UniqueId, out var order)) continue;
                    var update = order.Update.Clone();
                    update.CurrentVolume = revise.Volume;
                    if (revise.LimitPrice is not null) update.CurrentLimitPrice = revise.LimitPrice;
                    if (revise.StopPrice is not null) update.CurrentStopPrice = revise.StopPrice;
                    if (revise.TrailPrice is not null) update.TrailDistance = revise.TrailPrice;
                    update.Change = OrderChange.RevisionSuccess;
                    update.Time = Timestamp.FromDateTime(DateTime.UtcNow);
                    order.Update = update;
                    SendOrders(session, statuses: new[] { StatusOf(update) });
                }
                break;

            case ClientMessage.PayloadOneofCase.OrderPull:
                if (!session.LoggedIn) break;
                foreach (var pull in message.OrderPull.Pulls)
                {
                    if (!orders.TryGetValue(pull.UniqueId, out var order) || order.Update.Status != T4Proto.V1.Common.OrderStatus.Working) continue;
                    var update = order.Update.Clone();
                    update.Status = T4Proto.V1.Common.OrderStatus.Finished;
                    update.Change = OrderChange.PullSuccess;
                    update.Time = Timestamp.FromDateTime(DateTime.UtcNow);
                    order.Update = update;
                    SendOrders(session, statuses: new[] { StatusOf(update) });
                }
                break;
        }
    }

    private void Submit(Session session, OrderSubmit submit)
    {
        if (!markets.TryGetValue(submit.MarketId, out var market))
            return;
        var main = submit.Orders.FirstOrDefault();
        if (main is null)
            return;

        var now = Timestamp.FromDateTime(DateTime.UtcNow);
        OrderUpdate NewUpdate(OrderSubmit.Types.Order o, string parent, T4Proto.V1.Common.OrderStatus status) => new()
        {
            AccountId = submit.AccountId, ExchangeId = market.ExchangeId, ContractId = market.ContractId, MarketId = market.MarketId,
            UniqueId = "ORD" + Interlocked.Increment(ref nextId), Tag = o.Tag, ParentUniqueId = parent ?? string.Empty,
            BuySell = o.BuySell, PriceType = o.PriceType, TimeType = o.TimeType, Status = status, Change = OrderChange.SubmissionSuccess,
            CurrentVolume = o.Volume, CurrentLimitPrice = o.LimitPrice, CurrentStopPrice = o.StopPrice, TrailDistance = o.TrailDistance, Time = now
        };

        if (main.PriceType == T4Proto.V1.Common.PriceType.Flatten)
        {
            Flatten(session, submit.AccountId, market);
            return;
        }

        var mainUpdate = NewUpdate(main, null, T4Proto.V1.Common.OrderStatus.Working);
        // Bracket legs are held orders of the main order's group (their prices the offsets sent), linked with it.
        var legs = submit.Orders.Skip(1).Select(leg => NewUpdate(leg, mainUpdate.UniqueId, T4Proto.V1.Common.OrderStatus.Held)).ToList();
        var group = new[] { mainUpdate }.Concat(legs).ToList();
        foreach (var update in group)
        {
            update.ExecutingGroupId = mainUpdate.UniqueId;
            if (legs.Count > 0) update.OrdersLinked = string.Join("_", group.Select(u => u.UniqueId));
            orders[update.UniqueId] = new Order { Update = update };
        }

        if (main.PriceType != T4Proto.V1.Common.PriceType.Market)
        {
            SendOrders(session, new[] { mainUpdate });
            return;
        }

        // A market order fills level by level against the opposite side of the book; what the book can't fill stays working.
        List<(decimal Price, int Volume)> levels;
        lock (market)
            levels = (main.BuySell == BuySell.Buy ? market.Offers : market.Bids).ToList();
        if (levels.Count == 0)
        {
            mainUpdate.Status = T4Proto.V1.Common.OrderStatus.Rejected;
            mainUpdate.Change = OrderChange.SubmissionRejected;
            mainUpdate.StatusDetail = "No price";
            SendOrders(session, new[] { mainUpdate });
            return;
        }
        var fills = new List<OrderUpdateTrade>();
        var cost = 0m;
        foreach (var level in levels)
        {
            var volume = Math.Min(level.Volume, main.Volume - mainUpdate.TotalFillVolume);
            if (volume <= 0) break;
            mainUpdate.TotalFillVolume += volume;
            cost += level.Price * volume;
            var done = mainUpdate.TotalFillVolume == main.Volume;
            if (done) { mainUpdate.Status = T4Proto.V1.Common.OrderStatus.Finished; mainUpdate.Change = OrderChange.TradeCompleted; }
            fills.Add(new OrderUpdateTrade
            {
                AccountId = submit.AccountId, ExchangeId = market.ExchangeId, ContractId = market.ContractId, MarketId = market.MarketId,
                UniqueId = mainUpdate.UniqueId, TradeId = "TRD" + Interlocked.Increment(ref nextId), BuySell = main.BuySell,
                PriceType = main.PriceType, Volume = volume, Price = P(level.Price), Time = now,
                Status = mainUpdate.Status, Change = done ? OrderChange.TradeCompleted : OrderChange.Trade, TotalFillVolume = mainUpdate.TotalFillVolume
            });
        }
        // The order goes out as it was submitted; its fills follow.
        var submitted = mainUpdate.Clone();
        submitted.Status = T4Proto.V1.Common.OrderStatus.Working;
        submitted.Change = OrderChange.SubmissionSuccess;
        submitted.TotalFillVolume = 0;
        SendOrders(session, new[] { submitted }, trades: fills);
        var filled = mainUpdate.TotalFillVolume;
        var position = positions.AddOrUpdate(submit.AccountId + "/" + market.MarketId,
            _ => main.BuySell == BuySell.Buy ? (filled, 0, cost) : (0, filled, cost),
            (_, p) => main.BuySell == BuySell.Buy ? (p.Buys + filled, p.Sells, p.Cost + cost) : (p.Buys, p.Sells + filled, p.Cost + cost));
        SendPosition(session, submit.AccountId, market, position);
        SendProfit(session, submit.AccountId, market, position);
    }

    private void Flatten(Session session, string accountId, Market market)
    {
        var key = accountId + "/" + market.MarketId;
        if (!positions.TryGetValue(key, out var position)) return;
        positions[key] = (0, 0, 0m);
        SendPosition(session, accountId, market, (0, 0, 0m));
    }

    private static void SendPosition(Session session, string accountId, Market market, (int Buys, int Sells, decimal Cost) position)
    {
        var volume = position.Buys + position.Sells;
        session.Send(new ServerMessage
        {
            AccountPosition = new AccountPosition
            {
                AccountId = accountId, ExchangeId = market.ExchangeId, ContractId = market.ContractId, MarketId = market.MarketId,
                Buys = position.Buys, Sells = position.Sells, AverageOpenPrice = P(volume == 0 ? 0 : position.Cost / volume),
                Time = Timestamp.FromDateTime(DateTime.UtcNow)
            }
        });
    }

    /// <summary>An open position's P/L: its net volume valued from its average open price to the best price it would close at.</summary>
    private static void SendProfit(Session session, string accountId, Market market, (int Buys, int Sells, decimal Cost) position)
    {
        var net = position.Buys - position.Sells;
        (decimal Price, int Volume)[] closeSide;
        lock (market)
            closeSide = (net > 0 ? market.Bids : market.Offers).ToArray();
        if (net == 0 || closeSide.Length == 0)
            return;
        var open = position.Cost / (position.Buys + position.Sells);
        session.Send(new ServerMessage
        {
            AccountPositionProfit = new AccountPositionProfit
            {
                AccountId = accountId, ExchangeId = market.ExchangeId, ContractId = market.ContractId, MarketId = market.MarketId,
                Upl = (double)(net * (closeSide[0].Price - open)) * market.TickValue / market.MinPriceIncrement
            }
        });
    }

    private static void SendOrders(Session session, IEnumerable<OrderUpdate> updates = null, IEnumerable<OrderUpdateStatus> statuses = null, IEnumerable<OrderUpdateTrade> trades = null)
    {
        var multi = new OrderUpdateMulti();
        multi.Updates.AddRange((updates ?? Array.Empty<OrderUpdate>()).Select(u => u.Clone()));
        multi.Statuses.AddRange(statuses ?? Array.Empty<OrderUpdateStatus>());
        multi.Trades.AddRange(trades ?? Array.Empty<OrderUpdateTrade>());
        session.Send(new ServerMessage { OrderUpdateMulti = multi });
    }

    private static OrderUpdateStatus StatusOf(OrderUpdate update) => new()
    {
        AccountId = update.AccountId, ExchangeId = update.ExchangeId, ContractId = update.ContractId, MarketId = update.MarketId,
        UniqueId = update.UniqueId, Status = update.Status, Change = update.Change, CurrentVolume = update.CurrentVolume,
        CurrentLimitPrice = update.CurrentLimitPrice, CurrentStopPrice = update.CurrentStopPrice, Time = update.Time
    };

    #endregion

    #region REST

    private (int Status, string Body) OnHttp(string path, Dictionary<string, string> query, Dictionary<string, string> headers)
    {
        if (!headers.TryGetValue("authorization", out var auth) || auth != "Bearer " + token)
            return (401, "{\"message\":\"Unauthorized\"}");

        string Q(string name) => query.TryGetValue(name, out var v) ? v : string.Empty;
        switch (path)
        {
            case "/api/markets/exchanges":
                lock (markets)
                    return (200, JsonConvert.SerializeObject(exchanges.Select(e => new { exchangeId = e, clearingExchange = e, description = e + " exchange" })));

            case "/api/markets/search":
                {
                    var search = Q("search");
                    lock (markets)
                        return (200, JsonConvert.SerializeObject(markets.Values
                            .Where(m => m.ExchangeId == Q("exchangeId") && (m.ContractId.Contains(search, StringComparison.OrdinalIgnoreCase) || m.MarketId.Contains(search, StringComparison.OrdinalIgnoreCase)))
                            .Select(m => new { exchangeID = m.ExchangeId, contractID = m.ContractId, marketID = m.MarketId, description = m.Description, contractType = m.ContractType, expiryDate = m.ExpiryDate })));
                }

            case "/api/markets/definition":
                {
                    Market m;
                    lock (markets)
                        m = markets.Values.FirstOrDefault(x => x.ExchangeId == Q("exchangeId") && x.ContractId == Q("contractId") && x.MarketId == Q("marketId"));
                    if (m is null)
                        return (404, "{\"message\":\"Market not found\"}");
                    return (200, JsonConvert.SerializeObject(new
                    {
                        exchangeID = m.ExchangeId, contractID = m.ContractId, marketID = m.MarketId, description = m.Description, contractType = m.ContractType,
                        expiryDate = m.ExpiryDate, minPriceIncrement = m.MinPriceIncrement, tickValue = m.TickValue, volumeIncrement = m.VolumeIncrement,
                        numerator = m.Numerator, denominator = m.Denominator
                    }));
                }

            case "/api/chart/tradehistory":
            case "/api/chart/barchart":
                {
                    var from = DateTime.Parse(Q("tradeDateStart"), CultureInfo.InvariantCulture);
                    var to = DateTime.Parse(Q("tradeDateEnd"), CultureInfo.InvariantCulture);
                    List<HistoryTrade> selected;
                    lock (trades)
                        selected = trades.Where(t => t.MarketId == Q("marketId") && t.TimeCst >= from && t.TimeCst <= to).OrderBy(t => t.TimeCst).ToList();
                    if (path.EndsWith("tradehistory"))
                        return (200, JsonConvert.SerializeObject(new
                        {
                            exchangeID = Q("exchangeId"), contractID = Q("contractId"), marketID = Q("marketId"),
                            trades = selected.Select(t => new { marketID = t.MarketId, time = t.TimeCst, tradePrice = t.Price.ToString(CultureInfo.InvariantCulture), volume = t.Volume, aggressorSide = t.AggressorSide })
                        }));

                    var step = Period(Q("barPeriod"), int.Parse(Q("barInterval"), CultureInfo.InvariantCulture));
                    var bars = selected.GroupBy(t => new DateTime(t.TimeCst.Ticks - t.TimeCst.Ticks % step.Ticks)).Select(g => new
                    {
                        marketID = Q("marketId"), time = g.Key, closeTime = g.Key + step,
                        openPrice = g.First().Price.ToString(CultureInfo.InvariantCulture), highPrice = g.Max(t => t.Price).ToString(CultureInfo.InvariantCulture),
                        lowPrice = g.Min(t => t.Price).ToString(CultureInfo.InvariantCulture), closePrice = g.Last().Price.ToString(CultureInfo.InvariantCulture),
                        volume = g.Sum(t => t.Volume), trades = g.Count()
                    });
                    return (200, JsonConvert.SerializeObject(new { bars }));
                }
        }
        return (404, "{\"message\":\"Not found\"}");
    }

    private static TimeSpan Period(string basePeriod, int interval) => basePeriod switch
    {
        "Second" => TimeSpan.FromSeconds(interval),
        "Minute" => TimeSpan.FromMinutes(interval),
        "Hour" => TimeSpan.FromHours(interval),
        "Day" => TimeSpan.FromDays(interval),
        "Week" => TimeSpan.FromDays(7 * interval),
        _ => throw new ArgumentException("Unsupported bar period " + basePeriod)
    };

    #endregion

    #region Transport

    private async Task AcceptLoop()
    {
        while (!stop.IsCancellationRequested)
        {
            TcpClient client;
            try { client = await listener.AcceptTcpClientAsync(stop.Token); }
            catch { return; }
            _ = Task.Run(() => Serve(client));
        }
    }

    private async Task Serve(TcpClient client)
    {
        try
        {
            var stream = client.GetStream();
            var head = new List<byte>();
            var last4 = 0u;
            while (last4 != 0x0D0A0D0A)
            {
                var b = stream.ReadByte();
                if (b < 0) { client.Close(); return; }
                head.Add((byte)b);
                last4 = (last4 << 8) | (byte)b;
            }
            var lines = Encoding.UTF8.GetString(head.ToArray()).Split("\r\n", StringSplitOptions.RemoveEmptyEntries);
            var target = lines[0].Split(' ')[1];
            var headers = lines.Skip(1).Where(l => l.Contains(':')).ToDictionary(l => l[..l.IndexOf(':')].Trim().ToLowerInvariant(), l => l[(l.IndexOf(':') + 1)..].Trim());
            var path = target.Split('?')[0];
            var query = (target.Contains('?') ? target[(target.IndexOf('?') + 1)..] : string.Empty)
                .Split('&', StringSplitOptions.RemoveEmptyEntries).Select(p => p.Split('=', 2))
                .ToDictionary(p => p[0], p => p.Length > 1 ? WebUtility.UrlDecode(p[1]) : string.Empty);

            if (headers.TryGetValue("upgrade", out var upgrade) && upgrade.Equals("websocket", StringComparison.OrdinalIgnoreCase))
            {
                var accept = Convert.ToBase64String(SHA1.HashData(Encoding.ASCII.GetBytes(headers["sec-websocket-key"] + "258EAFA5-E914-47DA-95CA-C5AB0DC85B11")));
                // The broker answers the subprotocol the client asks for (the vendor's socket names one).
                var protocol = headers.TryGetValue("sec-websocket-protocol", out var requested) ? "\r\nSec-WebSocket-Protocol: " + requested : string.Empty;
                stream.Write(Encoding.UTF8.GetBytes("HTTP/1.1 101 Switching Protocols\r\nUpgrade: websocket\r\nConnection: Upgrade\r\nSec-WebSocket-Accept: " + accept + protocol + "\r\n\r\n"));
                var session = new Session { Socket = WebSocket.CreateFromStream(stream, new WebSocketCreationOptions { IsServer = true, KeepAliveInterval = TimeSpan.Zero }) };
                sessions[session] = 0;
                var buffer = new byte[64 * 1024];
                var message = new MemoryStream();
                while (session.Socket.State == WebSocketState.Open)
                {
                    var result = await session.Socket.ReceiveAsync(buffer, stop.Token);
                    if (result.MessageType == WebSocketMessageType.Close) break;
                    message.Write(buffer, 0, result.Count);
                    if (!result.EndOfMessage) continue;
                    var clientMessage = ClientMessage.Parser.ParseFrom(message.ToArray());
                    message.SetLength(0);
                    OnClientMessage(session, clientMessage);
                }
                sessions.TryRemove(session, out _);
                client.Close();
                return;
            }

            var (status, body) = OnHttp(path, query, headers);
            var payload = Encoding.UTF8.GetBytes(body);
            stream.Write(Encoding.ASCII.GetBytes($"HTTP/1.1 {status} {(HttpStatusCode)status}\r\nContent-Type: application/json\r\nContent-Length: {payload.Length}\r\nConnection: close\r\n\r\n"));
            stream.Write(payload);
            stream.Flush();
            client.Close();
        }
        catch
        {
            client.Close();
        }
    }

    /// <summary>Cuts every socket without a close handshake, as a network failure would.</summary>
    public void DropSessions()
    {
        foreach (var session in sessions.Keys)
            session.Socket.Abort();
    }

    public void Dispose()
    {
        stop.Cancel();
        listener.Stop();
        foreach (var session in sessions.Keys)
            session.Socket.Abort();
    }

    #endregion
}
