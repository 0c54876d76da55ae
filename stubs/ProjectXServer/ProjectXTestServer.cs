// Stands in for: the futures gateway that 035's ProjectX vendor (ProjectXClient) talks to. A small server on 127.0.0.1
// (free port, Kestrel) with one user, accounts, contracts, bars and open positions and orders:
//   POST /api/Auth/loginApp {userName, password, ...} -> {token} (errorCode 3 for wrong credentials),
//        /api/Auth/validate, /api/Auth/logout, /api/Status/ping,
//        /api/Account/search, /api/contract/search {searchText} (name or description holds it),
//        /api/contract/searchById {name: id}, /api/History/retrieveBars {contractId, unit, unitNumber, startTime,
//        endTime, limit} (held bars of that unit in [start, end), newest first, at most limit),
//        /api/Position/searchOpen and /api/Order/searchOpen {accountId}, /api/Trade/search, /api/Order/search.
//   Body field names are read regardless of case. Every request but the login needs "Authorization: Bearer {token}" (errorCode 401 otherwise).
//   SignalR hubs (JSON via Newtonsoft): /hubs/market (Subscribe/UnsubscribeContractQuotes|Trades|MarketDepth(id);
//   PublishQuote sends GatewayQuote(contractId, data) to the subscribed connections) and /hubs/user
//   (SubscribeAccounts, Subscribe/Unsubscribe Orders|Positions|Trades(accountId)); both need ?access_token={token}.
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
    internal readonly ConcurrentDictionary<string, ConcurrentDictionary<string, byte>> QuoteSubscribers = new();
    internal readonly ConcurrentDictionary<string, byte> UserSubscriptions = new();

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

    public bool IsQuoteSubscribed(string contractId) => QuoteSubscribers.TryGetValue(contractId, out var c) && !c.IsEmpty;

    public bool IsUserSubscribed(string subscription) => UserSubscriptions.ContainsKey(subscription);

    /// <summary>Sends GatewayQuote to the connections subscribed to the contract's quotes; returns how many.</summary>
    public int PublishQuote(string contractId, decimal bid, decimal ask, decimal last)
    {
        if (!QuoteSubscribers.TryGetValue(contractId, out var connections) || connections.IsEmpty)
            return 0;
        var contract = contracts.First(c => c.Id == contractId);
        var data = new JObject
        {
            ["symbol"] = contractId, ["symbolName"] = contract.Name, ["lastPrice"] = last, ["bestBid"] = bid, ["bestAsk"] = ask,
            ["change"] = 0, ["changePercent"] = 0, ["open"] = last, ["high"] = last, ["low"] = last, ["volume"] = 0,
            ["lastUpdated"] = DateTimeOffset.UtcNow, ["timestamp"] = DateTimeOffset.UtcNow
        };
        var hub = app.Services.GetRequiredService<IHubContext<MarketHub>>();
        hub.Clients.Clients(connections.Keys.ToList()).SendAsync("GatewayQuote", contractId, data).GetAwaiter().GetResult();
        return connections.Count;
    }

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
                "order/searchopen" or "order/search" => Ok(new JObject { ["orders"] = new JArray() }),
                "trade/search" => Ok(new JObject { ["trades"] = new JArray() }),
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

    public void SubscribeContractQuotes(string contractId) => server.QuoteSubscribers.GetOrAdd(contractId, _ => new()).TryAdd(Context.ConnectionId, 0);
    public void UnsubscribeContractQuotes(string contractId) { if (server.QuoteSubscribers.TryGetValue(contractId, out var c)) c.TryRemove(Context.ConnectionId, out _); }
    public void SubscribeContractTrades(string contractId) { }
    public void UnsubscribeContractTrades(string contractId) { }
    public void SubscribeContractMarketDepth(string contractId) { }
    public void UnsubscribeContractMarketDepth(string contractId) { }

    public override Task OnDisconnectedAsync(Exception exception)
    {
        foreach (var c in server.QuoteSubscribers.Values)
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

    public void SubscribeAccounts() => server.UserSubscriptions.TryAdd("accounts", 0);
    public void UnsubscribeAccounts() => server.UserSubscriptions.TryRemove("accounts", out _);
    public void SubscribeOrders(int accountId) => server.UserSubscriptions.TryAdd("orders:" + accountId, 0);
    public void UnsubscribeOrders(int accountId) => server.UserSubscriptions.TryRemove("orders:" + accountId, out _);
    public void SubscribePositions(int accountId) => server.UserSubscriptions.TryAdd("positions:" + accountId, 0);
    public void UnsubscribePositions(int accountId) => server.UserSubscriptions.TryRemove("positions:" + accountId, out _);
    public void SubscribeTrades(int accountId) => server.UserSubscriptions.TryAdd("trades:" + accountId, 0);
    public void UnsubscribeTrades(int accountId) => server.UserSubscriptions.TryRemove("trades:" + accountId, out _);
}
