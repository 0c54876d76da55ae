using ElraZoServer;
using TradingPlatform.BusinessLayer;

namespace ElraZo.Tests;

/// <summary>
/// One replacement brokerage for all tests (AAPL and MSFT with trades two days ago and quotes, an account holding 10
/// AAPL and an open MSFT limit order), the core initialized from the output folder, and one connected sandbox
/// "ElraZo" connection pointed at the server.
/// </summary>
public sealed class ElraZoFixture : IDisposable
{
    public const string Token = "elrazo-token";
    public const string AccountId = "VA1000";
    public static readonly DateTime HistoryStart = DateTime.UtcNow.Date.AddDays(-2).AddHours(15);

    public ElraZoTestServer Server { get; } = new(Token);
    public Connection Connection { get; }
    public int OpenOrderId { get; }

    public ElraZoFixture()
    {
        // The vendor's request values are hidden strings (markers in this build): its exchange and stock type filters, the
        // one-minute and daily intervals.
        Server.AddSecurity("AAPL", a.r.냤(), a.r.낝(), "Apple Inc");
        Server.AddSecurity("MSFT", a.r.냤(), a.r.낝(), "Microsoft Corp");
        Server.Intervals[a.r.냙()] = TimeSpan.FromMinutes(1);
        Server.HistoryIntervals[a.r.나()] = "day";
        Server.AddTrade("AAPL", HistoryStart.AddSeconds(5), 170.10, 100);
        Server.AddTrade("AAPL", HistoryStart.AddSeconds(40), 170.50, 50);
        Server.AddTrade("AAPL", HistoryStart.AddSeconds(70), 169.90, 30);
        Server.AddTrade("AAPL", HistoryStart.AddDays(1), 171.00, 10);
        Server.AddTrade("MSFT", HistoryStart, 400, 10);
        Server.SetQuote("AAPL", 170.00, 200, 170.30, 300, HistoryStart.AddDays(1));
        Server.SetQuote("MSFT", 399.50, 5, 400.50, 7, HistoryStart.AddDays(1));
        Server.AddOption("AAPL260116C00150000", "AAPL", new DateTime(2026, 1, 16), 150, "call");
        Server.AddOption("AAPL260116P00150000", "AAPL", new DateTime(2026, 1, 16), 150, "put");
        Server.AddOption("AAPL260116C00000000", "AAPL", new DateTime(2026, 1, 16), 0, "call");
        Server.AddAccount(AccountId, 100_000);
        Server.SubmitOrder(AccountId, new() { ["class"] = "equity", ["symbol"] = "AAPL", ["side"] = "buy", ["quantity"] = "10", ["type"] = "market", ["duration"] = "day" });
        var reply = Server.SubmitOrder(AccountId, new() { ["class"] = "equity", ["symbol"] = "MSFT", ["side"] = "buy", ["quantity"] = "2", ["type"] = "limit", ["duration"] = "gtc", ["price"] = "390" });
        OpenOrderId = (int)System.Text.Json.Nodes.JsonNode.Parse(reply)!["order"]!["id"]!;

        Core.Instance.Initialize();
        Connection = CreateConnection(Token, ElraZo.CONNECTION_DEMO);
        var result = Connection.Connect();
        Assert.True(result.Success, result.Message);
    }

    /// <summary>A connection made from the one the vendor lists, with the token, the environment and the server.</summary>
    public Connection CreateConnection(string token, string environment)
    {
        var info = Core.Instance.Connections.ConnectionsInfo.Single(i => i.VendorName == ElraZo.VENDOR_NAME);
        return Core.Instance.Connections.CreateConnection(info, new List<SettingItem>
        {
            new SettingItemRadioLocalized(ElraZo.CONNECTION, new SelectItem(environment, environment), new List<SelectItem>()),
            new SettingItemPassword(ElraZo.API_TOKEN, new PasswordHolder(token)),
            new SettingItemString(ElraZo.SERVER_URL, Server.HttpUrl)
        });
    }

    public Symbol Symbol(string id) => Connection.GetSymbol(new GetSymbolRequestParameters { SymbolId = id });

    public static void WaitFor(Func<bool> condition, string what)
        => Assert.True(SpinWait.SpinUntil(condition, TimeSpan.FromSeconds(60)), "Timed out waiting for " + what);

    public void Dispose()
    {
        Connection.Disconnect();
        Server.Dispose();
    }
}

[CollectionDefinition(Name)]
public sealed class ElraZoCollection : ICollectionFixture<ElraZoFixture>
{
    public const string Name = "ElraZo";
}
