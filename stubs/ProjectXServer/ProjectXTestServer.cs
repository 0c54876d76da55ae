// Stands in for: the futures gateway that 035's ProjectX vendor (ProjectXClient) talks to. A small server on 127.0.0.1
// (free port, Kestrel) with one user, accounts, contracts, bars and open positions and orders:
//   POST /api/Auth/loginApp {userName, password, ...} -> {token} (errorCode 3 for wrong credentials),
//        /api/Auth/validate, /api/Auth/logout, /api/Status/ping,
//        /api/Account/search, /api/contract/search {searchText} (name or description holds it),
//        /api/contract/searchById {name: id}, /api/History/retrieveBars {contractId, unit, unitNumber, startTime,
//        endTime, limit} (held bars of that unit in [start, end), newest first, at most limit),
//        /api/Position/searchOpen and /api/Order/searchOpen {accountId}, /api/Order/search and /api/Trade/search
//        {accountId, startTimestamp, endTimestamp} (the kept orders and fills of the account created in the range),
//        /api/Order/place {accountId, contractId, type, side (0 buy, 1 sell), size, limitPrice, stopPrice} -> {orderId}
//        (a market order fills at once at the last published ask/bid and is refused with no quote; a limit or stop order
//        rests and fills when a published quote reaches it), /api/Order/modify {accountId, orderId, size, limitPrice,
//        stopPrice}, /api/Order/cancel {accountId, orderId} (an order that is no longer open is refused),
//        /api/Position/partialCloseContract {accountId, contractId, size} (a market order of the size against the
//        position; mended: the close was refused as an unknown endpoint).
//   Body field names are read regardless of case. Every request but the login needs "Authorization: Bearer {token}" (errorCode 401 otherwise).
//   Each fill is booked into the account's position of the contract (mended: fills left the positions as they were).
//   SignalR hubs (JSON via Newtonsoft): /hubs/market (Subscribe/UnsubscribeContractQuotes|Trades|MarketDepth(id); a quote
//   subscriber gets the contract's last published quote at once (mended: nothing until the next PublishQuote);
//   PublishQuote sends GatewayQuote(contractId, data), PublishTrade GatewayTrade(contractId, [trade]) and PublishDepth
//   GatewayDepth(contractId, [entries]) to the subscribed connections; each fill also prints a trade) and /hubs/user
//   (SubscribeAccounts, Subscribe/Unsubscribe Orders|Positions|Trades(accountId); an order's changes go out as
//   GatewayUserOrder, its fills as GatewayUserTrade and the position they change as GatewayUserPosition {action, data}); both need ?access_token={token}.
using System.Collections.Concurrent;
using System.Net;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Hosting;
using Microsoft.AspNetCore.Hosting.Server;
using Microsoft.AspNetCore.Hosting.Server.Features;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.SignalR;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace ProjectXServer;

public sealed class ProjectXTestServer : IDisposable
{
    public sealed record Contract(string Id, string Name, string Description, double TickSize, double TickValue);
    public sealed record Bar(DateTime Time, double Open, double High, double Low, double Close, int Volume);

    private readonly WebApplication app;
    private readonly string user, password;
    private readonly List<JObject> accounts = new();
    private readonly List<Contract> contracts = new();
    private readonly ConcurrentDictionary<string, List<Bar>> bars = new();
    private readonly List<JObject> positions = new();
    private readonly List<JObject> orders = new();
    private readonly List<JObject> trades = new();
    private readonly ConcurrentDictionary<string, (decimal Bid, decimal Ask)> lastQuotes = new();
    private readonly ConcurrentDictionary<string, JObject> lastQuoteData = new();
    private long nextOrderId = 1000, nextTradeId = 5000;
    internal readonly ConcurrentDictionary<string, ConcurrentDictionary<string, byte>> QuoteSubscribers = new();
    internal readonly ConcurrentDictionary<string, ConcurrentDictionary<string, byte>> TradeSubscribers = new();
    internal readonly ConcurrentDictionary<string, ConcurrentDictionary<string, byte>> DepthSubscribers = new();
    internal readonly ConcurrentDictionary<string, ConcurrentDictionary<string, byte>> UserSubscriptions = new();

    public ProjectXTestServer(string user, string password)
    {
        this.user = user;
        this.password = password;
        Token = "px-" + Guid.NewGuid().ToString("N");
        var builder = WebApplication.CreateSlimBuilder();
        builder.Logging.ClearProviders();
        builder.WebHost.UseKestrel(options => options.Listen(IPAddress.Loopback, 0));
        builder.Services.AddSingleton(this);
        builder.Services.AddSignalR().AddNewtonsoftJsonProtocol();
        app = builder.Build();
        app.UseWebSockets();
        app.MapHub<MarketHub>("/hubs/market");
        app.MapHub<UserHub>("/hubs/user");
        app.MapPost("/api/{group}/{action}", Rest);
        app.StartAsync().GetAwaiter().GetResult();
        var address = app.Services.GetRequiredService<IServer>().Features.Get<IServerAddressesFeature>()!.Addresses.First();
        Url = "http://127.0.0.1:" + new Uri(address).Port;
    }

    public string Token { get; }
    public string Url { get; }
    public string RestEndpoint => Url + "/api/";
    public string MarketHub => Url + "/hubs/market";
    public string UserHub => Url + "/hubs/user";

    /// <summary>The device id the last login sent.</summary>
    public string LastDeviceId { get; private set; }

    public void AddAccount(int id, string name, double balance, bool canTrade = true, bool isVisible = true)
    {
        lock (accounts)
            accounts.Add(new JObject { ["id"] = id, ["name"] = name, ["balance"] = balance, ["canTrade"] = canTrade, ["isVisible"] = isVisible });
    }

    public void AddContract(Contract contract) { lock (contracts) contracts.Add(contract); }

    /// <summary>Holds bars of a contract for a unit (1 second .. 6 month) and unit number.</summary>
    public void AddBars(string contractId, int unit, int unitNumber, params Bar[] items)
        => bars.GetOrAdd($"{contractId}|{unit}|{unitNumber}", _ => new List<Bar>()).AddRange(items);

    public void AddPosition(long id, int accountId, string contractId, bool isLong, double size, double averagePrice)
    {
        lock (positions)
            positions.Add(new JObject
            {
                ["id"] = id, ["accountId"] = accountId, ["contractId"] = contractId, ["creationTimestamp"] = DateTimeOffset.UtcNow,
                ["type"] = isLong ? 1 : 2, ["size"] = size, ["averagePrice"] = averagePrice
            });
    }

    /// <summary>The contract's last published quote, which a new quote subscriber gets at once.</summary>
    internal JObject LastQuote(string contractId) => lastQuoteData.GetValueOrDefault(contractId);

    public bool IsQuoteSubscribed(string contractId) => QuoteSubscribers.TryGetValue(contractId, out var c) && !c.IsEmpty;

    public bool IsTradeSubscribed(string contractId) => TradeSubscribers.TryGetValue(contractId, out var c) && !c.IsEmpty;

    public bool IsDepthSubscribed(string contractId) => DepthSubscribers.TryGetValue(contractId, out var c) && !c.IsEmpty;

    public bool IsUserSubscribed(string subscription) => UserSubscriptions.TryGetValue(subscription, out var c) && !c.IsEmpty;

    /// <summary>The account's orders that are still open, as the gateway keeps them.</summary>
    public IReadOnlyList<JObject> OpenOrders(int accountId) => Locked(orders, l => l.Where(o => (int)o["accountId"] == accountId && (int)o["status"] == Open).Select(o => (JObject)o.DeepClone()).ToList());

    /// <summary>
    /// Sends GatewayQuote to the connections subscribed to the contract's quotes (returns how many); the bid and ask
    /// are kept as the prices market orders fill at, and resting orders they reach fill.
    /// </summary>
    public int PublishQuote(string contractId, decimal bid, decimal ask, decimal last)
    {
        lastQuotes[contractId] = (bid, ask);
        foreach (var order in Locked(orders, l => l.Where(o => (string)o["contractId"] == contractId && (int)o["status"] == Open).ToList()))
            if (FillPrice(order, bid, ask) is { } price)
                Fill(order, price);
        var contract = contracts.First(c => c.Id == contractId);
        var data = new JObject
        {
            ["symbol"] = contractId, ["symbolName"] = contract.Name, ["lastPrice"] = last, ["bestBid"] = bid, ["bestAsk"] = ask,
            ["change"] = 0, ["changePercent"] = 0, ["open"] = last, ["high"] = last, ["low"] = last, ["volume"] = 0,
            ["lastUpdated"] = DateTimeOffset.UtcNow, ["timestamp"] = DateTimeOffset.UtcNow
        };
        lastQuoteData[contractId] = data;
        if (!QuoteSubscribers.TryGetValue(contractId, out var connections) || connections.IsEmpty)
            return 0;
        var hub = app.Services.GetRequiredService<IHubContext<MarketHub>>();
        hub.Clients.Clients(connections.Keys.ToList()).SendAsync("GatewayQuote", contractId, data).GetAwaiter().GetResult();
        return connections.Count;
    }

    /// <summary>Sends GatewayTrade (one print; type 0 buy, 1 sell) to the connections subscribed to the contract's trades.</summary>
    public void PublishTrade(string contractId, decimal price, decimal volume, int type)
        => Send(TradeSubscribers, contractId, "GatewayTrade", new JArray(new JObject
        {
            ["symbolId"] = contractId, ["price"] = price, ["volume"] = volume, ["type"] = type, ["timestamp"] = DateTimeOffset.UtcNow
        }));

    /// <summary>
    /// Sends GatewayDepth to the connections subscribed to the contract's depth: one entry a level (type 1 ask, 2 bid,
    /// 3 best ask, 4 best bid, 6 reset; volume 0 removes the level).
    /// </summary>
    public void PublishDepth(string contractId, params (int Type, decimal Price, decimal Volume)[] levels)
        => Send(DepthSubscribers, contractId, "GatewayDepth", new JArray(levels.Select(l => new JObject
        {
            ["timestamp"] = DateTimeOffset.UtcNow, ["type"] = l.Type, ["price"] = l.Price, ["volume"] = l.Volume, ["currentVolume"] = (int)l.Volume
        })));

    private void Send(ConcurrentDictionary<string, ConcurrentDictionary<string, byte>> subscribers, string key, string method, JArray data)
    {
        if (subscribers.TryGetValue(key, out var connections) && !connections.IsEmpty)
            app.Services.GetRequiredService<IHubContext<MarketHub>>().Clients.Clients(connections.Keys.ToList()).SendAsync(method, key, data).GetAwaiter().GetResult();
    }

    private void SendUser(string subscription, string method, int action, JObject data)
    {
        if (UserSubscriptions.TryGetValue(subscription, out var connections) && !connections.IsEmpty)
            app.Services.GetRequiredService<IHubContext<UserHub>>().Clients.Clients(connections.Keys.ToList()).SendAsync(method, new JObject { ["action"] = action, ["data"] = data.DeepClone() }).GetAwaiter().GetResult();
    }

    // Order states and types as the gateway numbers them.
    private const int Open = 1, Filled = 2, Cancelled = 3, Limit = 1, Market = 2, Stop = 4;

    private JObject PlaceOrder(JObject request)
    {
        var contractId = (string)Field(request, "contractId");
        var type = (int?)Field(request, "type") ?? 0;
        var side = (int?)Field(request, "side") ?? 0;
        var size = (int?)Field(request, "size") ?? 0;
        if (Locked(contracts, l => l.All(c => c.Id != contractId)))
            return Error(1, "Contract not found");
        if (size <= 0 || type is not (Limit or Market or Stop))
            return Error(2, "Invalid order");
        if ((type == Limit && Field(request, "limitPrice") is null) || (type == Stop && Field(request, "stopPrice") is null))
            return Error(2, "Invalid order price");
        if (type == Market && !lastQuotes.ContainsKey(contractId))
            return Error(2, "No market for " + contractId);
        var now = DateTimeOffset.UtcNow;
        var order = new JObject
        {
            ["id"] = Interlocked.Increment(ref nextOrderId), ["accountId"] = (int)Field(request, "accountId"), ["contractId"] = contractId,
            ["creationTimestamp"] = now, ["updateTimestamp"] = now, ["status"] = Open, ["type"] = type, ["side"] = side, ["size"] = size,
            ["limitPrice"] = Field(request, "limitPrice"), ["stopPrice"] = Field(request, "stopPrice"), ["fillVolume"] = 0
        };
        lock (orders)
            orders.Add(order);
        SendUser("orders:" + order["accountId"], "GatewayUserOrder", 0, order);
        if (lastQuotes.TryGetValue(contractId, out var quote) && FillPrice(order, quote.Bid, quote.Ask) is { } price)
            Fill(order, price);
        return Ok(new JObject { ["orderId"] = order["id"] });
    }

    /// <summary>Closes the size of the account's position in the contract by a market order against it.</summary>
    private JObject ClosePosition(JObject request)
    {
        var position = Locked(positions, l => l.FirstOrDefault(p => (int)p["accountId"] == (int?)Field(request, "accountId") && (string)p["contractId"] == (string)Field(request, "contractId")));
        if (position == null)
            return Error(1, "Position not found");
        var reply = PlaceOrder(new JObject { ["accountId"] = position["accountId"], ["contractId"] = position["contractId"], ["type"] = Market, ["side"] = (int)position["type"] == 1 ? 1 : 0, ["size"] = Field(request, "size") });
        return (bool)reply["success"] ? Ok(new JObject()) : reply;
    }

    private JObject ChangeOrder(JObject request, bool cancel)
    {
        var order = Locked(orders, l => l.FirstOrDefault(o => (long)o["id"] == (long?)Field(request, "orderId") && (int)o["accountId"] == (int?)Field(request, "accountId")));
        if (order == null)
            return Error(1, "Order not found");
        lock (order)
        {
            if ((int)order["status"] != Open)
                return Error(2, "Order is not open");
            if (cancel)
                order["status"] = Cancelled;
            foreach (var name in new[] { "size", "limitPrice", "stopPrice" })
                if (!cancel && Field(request, name) is { Type: not JTokenType.Null } value)
                    order[name] = value;
            order["updateTimestamp"] = DateTimeOffset.UtcNow;
        }
        SendUser("orders:" + order["accountId"], "GatewayUserOrder", 1, order);
        if (!cancel && lastQuotes.TryGetValue((string)order["contractId"], out var quote) && FillPrice(order, quote.Bid, quote.Ask) is { } price)
            Fill(order, price);
        return Ok(new JObject());
    }

    /// <summary>The price an open order fills at against a bid and ask: a buy at the ask, a sell at the bid, once a limit or stop is reached.</summary>
    private static decimal? FillPrice(JObject order, decimal bid, decimal ask)
    {
        var buy = (int)order["side"] == 0;
        var price = buy ? ask : bid;
        var reached = (int)order["type"] switch
        {
            Market => true,
            Limit => buy ? price <= (decimal)order["limitPrice"] : price >= (decimal)order["limitPrice"],
            Stop => buy ? price >= (decimal)order["stopPrice"] : price <= (decimal)order["stopPrice"],
            _ => false
        };
        return reached ? price : null;
    }

    /// <summary>Fills the whole order: the fill is kept as a trade, goes to the account's trade and order subscribers and prints on the market.</summary>
    private void Fill(JObject order, decimal price)
    {
        lock (order)
        {
            if ((int)order["status"] != Open)
                return;
            order["status"] = Filled;
            order["fillVolume"] = order["size"];
            order["updateTimestamp"] = DateTimeOffset.UtcNow;
        }
        var trade = new JObject
        {
            ["id"] = Interlocked.Increment(ref nextTradeId), ["accountId"] = order["accountId"], ["contractId"] = order["contractId"],
            ["creationTimestamp"] = DateTime.UtcNow, ["price"] = price, ["profitAndLoss"] = null, ["fees"] = 0, ["side"] = order["side"],
            ["size"] = order["size"], ["voided"] = false, ["orderId"] = order["id"]
        };
        lock (trades)
            trades.Add(trade);
        SendUser("trades:" + order["accountId"], "GatewayUserTrade", 0, trade);
        SendUser("orders:" + order["accountId"], "GatewayUserOrder", 1, order);
        BookPosition(order, price);
        PublishTrade((string)order["contractId"], price, (decimal)order["size"], (int)order["side"]);
    }

    /// <summary>Books a fill into the account's position of the contract (netted; removed when flat) and sends it to the account's position subscribers.</summary>
    private void BookPosition(JObject order, decimal price)
    {
        var fill = (double)order["size"] * ((int)order["side"] == 0 ? 1 : -1);
        JObject position;
        int action;
        lock (positions)
        {
            position = positions.FirstOrDefault(p => (int)p["accountId"] == (int)order["accountId"] && (string)p["contractId"] == (string)order["contractId"]);
            action = position == null ? 0 : 1;
            position ??= new JObject { ["id"] = order["id"], ["accountId"] = order["accountId"], ["contractId"] = order["contractId"], ["creationTimestamp"] = DateTimeOffset.UtcNow, ["type"] = 1, ["size"] = 0d, ["averagePrice"] = 0d };
            var held = (double)position["size"] * ((int)position["type"] == 1 ? 1 : -1);
            var after = held + fill;
            if (held == 0 || Math.Sign(held) == Math.Sign(fill))
                position["averagePrice"] = (Math.Abs(held) * (double)position["averagePrice"] + Math.Abs(fill) * (double)price) / Math.Abs(after);
            else if (Math.Sign(after) == Math.Sign(fill))
                position["averagePrice"] = (double)price;
            position["size"] = Math.Abs(after);
            position["type"] = after < 0 ? 2 : 1;
            if (after == 0)
                (action, _) = (2, positions.Remove(position));
            else if (action == 0)
                positions.Add(position);
        }
        SendUser("positions:" + order["accountId"], "GatewayUserPosition", action, position);
    }

    /// <summary>The kept orders or trades of the request's account created in its [startTimestamp, endTimestamp] range.</summary>
    private static JArray Search(List<JObject> list, JObject request)
    {
        var start = (DateTime?)Field(request, "startTimestamp") ?? DateTime.MinValue;
        var end = (DateTime?)Field(request, "endTimestamp") ?? DateTime.MaxValue;
        return new JArray(Locked(list, l => l.Where(item => (int)item["accountId"] == (int?)Field(request, "accountId")
            && ((DateTime)item["creationTimestamp"]).ToUniversalTime() is var time && time >= start.ToUniversalTime() && time <= end.ToUniversalTime())
            .Select(item => item.DeepClone()).ToList()));
    }

    private static JToken Field(JObject request, string name) => request.GetValue(name, StringComparison.OrdinalIgnoreCase);

    private async Task Rest(HttpContext context, string group, string action)
    {
        var body = await new StreamReader(context.Request.Body).ReadToEndAsync();
        var request = string.IsNullOrWhiteSpace(body) ? new JObject() : JObject.Parse(body);
        var path = (group + "/" + action).ToLowerInvariant();
        JObject reply;
        if (path == "auth/loginapp")
        {
            var ok = (string)request.GetValue("userName", StringComparison.OrdinalIgnoreCase) == user && (string)request.GetValue("password", StringComparison.OrdinalIgnoreCase) == password;
            LastDeviceId = (string)request.GetValue("deviceId", StringComparison.OrdinalIgnoreCase);
            reply = ok ? Ok(new JObject { ["token"] = Token }) : Error(3, null);
        }
        else if (context.Request.Headers.Authorization.ToString() != "Bearer " + Token)
            reply = Error(401, "Unauthorized");
        else
            reply = path switch
            {
                "auth/validate" => Ok(new JObject { ["newToken"] = Token }),
                "auth/logout" or "status/ping" => Ok(new JObject()),
                "account/search" => Ok(new JObject { ["accounts"] = new JArray(Locked(accounts, a => a.ToList())) }),
                "contract/search" => Ok(new JObject { ["contracts"] = new JArray(Search((string)request.GetValue("searchText", StringComparison.OrdinalIgnoreCase) ?? "").Select(JObject.FromObject)) }),
                "contract/searchbyid" => Locked(contracts, l => l.FirstOrDefault(c => c.Id == (string)request.GetValue("name", StringComparison.OrdinalIgnoreCase))) is { } found
                    ? Ok(new JObject { ["contract"] = JObject.FromObject(found) })
                    : Error(1, "Contract not found"),
                "history/retrievebars" => Ok(new JObject { ["bars"] = new JArray(Bars(request).Select(b => new JObject { ["t"] = b.Time, ["o"] = b.Open, ["h"] = b.High, ["l"] = b.Low, ["c"] = b.Close, ["v"] = b.Volume })) }),
                "position/searchopen" => Ok(new JObject { ["positions"] = new JArray(Locked(positions, l => l.Where(p => (int)p["accountId"] == (int)request.GetValue("accountId", StringComparison.OrdinalIgnoreCase)).ToList())) }),
                "order/searchopen" => Ok(new JObject { ["orders"] = new JArray(OpenOrders((int?)Field(request, "accountId") ?? 0)) }),
                "order/search" => Ok(new JObject { ["orders"] = Search(orders, request) }),
                "trade/search" => Ok(new JObject { ["trades"] = Search(trades, request) }),
                "order/place" => PlaceOrder(request),
                "order/modify" => ChangeOrder(request, cancel: false),
                "order/cancel" => ChangeOrder(request, cancel: true),
                "position/partialclosecontract" => ClosePosition(request),
                _ => Error(404, "Unknown endpoint " + path)
            };
        context.Response.ContentType = "application/json";
        await context.Response.WriteAsync(reply.ToString(Formatting.None));
    }

    private IEnumerable<Contract> Search(string text)
        => Locked(contracts, l => l.Where(c => c.Name.Contains(text, StringComparison.OrdinalIgnoreCase) || c.Description.Contains(text, StringComparison.OrdinalIgnoreCase)).ToList());

    private IEnumerable<Bar> Bars(JObject request)
    {
        var key = $"{(string)request.GetValue("contractId", StringComparison.OrdinalIgnoreCase)}|{(int)request.GetValue("unit", StringComparison.OrdinalIgnoreCase)}|{(int)request.GetValue("unitNumber", StringComparison.OrdinalIgnoreCase)}";
        var start = (DateTime)request.GetValue("startTime", StringComparison.OrdinalIgnoreCase);
        var end = (DateTime)request.GetValue("endTime", StringComparison.OrdinalIgnoreCase);
        var limit = (int?)request.GetValue("limit", StringComparison.OrdinalIgnoreCase) ?? 20000;
        return bars.TryGetValue(key, out var list)
            ? list.Where(b => b.Time >= start && b.Time < end).OrderByDescending(b => b.Time).Take(limit).ToList()
            : new List<Bar>();
    }

    private static TResult Locked<T, TResult>(List<T> list, Func<List<T>, TResult> read) { lock (list) return read(list); }

    private static JObject Ok(JObject fields)
    {
        fields["success"] = true;
        fields["errorCode"] = 0;
        fields["errorMessage"] = null;
        return fields;
    }

    private static JObject Error(int code, string message) => new() { ["success"] = false, ["errorCode"] = code, ["errorMessage"] = message };

    internal bool Authorized(HubCallerContext context) => context.GetHttpContext()?.Request.Query["access_token"].ToString() == Token;

    public void Dispose()
    {
        app.StopAsync().GetAwaiter().GetResult();
        ((IDisposable)app).Dispose();
    }
}

/// <summary>The market hub: quote, trade and depth subscriptions by contract id.</summary>
public sealed class MarketHub(ProjectXTestServer server) : Hub
{
    public override Task OnConnectedAsync()
    {
        if (!server.Authorized(Context))
            Context.Abort();
        return Task.CompletedTask;
    }

    public async Task SubscribeContractQuotes(string contractId)
    {
        server.QuoteSubscribers.GetOrAdd(contractId, _ => new()).TryAdd(Context.ConnectionId, 0);
        if (server.LastQuote(contractId) is { } data)
            await Clients.Caller.SendAsync("GatewayQuote", contractId, data);
    }
    public void UnsubscribeContractQuotes(string contractId) { if (server.QuoteSubscribers.TryGetValue(contractId, out var c)) c.TryRemove(Context.ConnectionId, out _); }
    public void SubscribeContractTrades(string contractId) => server.TradeSubscribers.GetOrAdd(contractId, _ => new()).TryAdd(Context.ConnectionId, 0);
    public void UnsubscribeContractTrades(string contractId) { if (server.TradeSubscribers.TryGetValue(contractId, out var c)) c.TryRemove(Context.ConnectionId, out _); }
    public void SubscribeContractMarketDepth(string contractId) => server.DepthSubscribers.GetOrAdd(contractId, _ => new()).TryAdd(Context.ConnectionId, 0);
    public void UnsubscribeContractMarketDepth(string contractId) { if (server.DepthSubscribers.TryGetValue(contractId, out var c)) c.TryRemove(Context.ConnectionId, out _); }

    public override Task OnDisconnectedAsync(Exception exception)
    {
        foreach (var c in server.QuoteSubscribers.Values.Concat(server.TradeSubscribers.Values).Concat(server.DepthSubscribers.Values))
            c.TryRemove(Context.ConnectionId, out _);
        return Task.CompletedTask;
    }
}

/// <summary>The user hub: account, order, position and trade subscriptions.</summary>
public sealed class UserHub(ProjectXTestServer server) : Hub
{
    public override Task OnConnectedAsync()
    {
        if (!server.Authorized(Context))
            Context.Abort();
        return Task.CompletedTask;
    }

    public void SubscribeAccounts() => Subscribe("accounts");
    public void UnsubscribeAccounts() => Unsubscribe("accounts");
    public void SubscribeOrders(int accountId) => Subscribe("orders:" + accountId);
    public void UnsubscribeOrders(int accountId) => Unsubscribe("orders:" + accountId);
    public void SubscribePositions(int accountId) => Subscribe("positions:" + accountId);
    public void UnsubscribePositions(int accountId) => Unsubscribe("positions:" + accountId);
    public void SubscribeTrades(int accountId) => Subscribe("trades:" + accountId);
    public void UnsubscribeTrades(int accountId) => Unsubscribe("trades:" + accountId);

    private void Subscribe(string subscription) => server.UserSubscriptions.GetOrAdd(subscription, _ => new()).TryAdd(Context.ConnectionId, 0);
    private void Unsubscribe(string subscription) { if (server.UserSubscriptions.TryGetValue(subscription, out var c)) c.TryRemove(Context.ConnectionId, out _); }

    public override Task OnDisconnectedAsync(Exception exception)
    {
        foreach (var c in server.UserSubscriptions.Values)
            c.TryRemove(Context.ConnectionId, out _);
        return Task.CompletedTask;
    }
}
