using ProjectXServer;
using ProjectXVendor;
using TradingPlatform.BusinessLayer;
using static ProjectXServer.ProjectXTestServer;

namespace WeltenoVendors.Tests;

/// <summary>
/// The replacement gateway (a user with a visible and a hidden account, ES and MES contracts, minute bars, an open
/// position) and one connection of the part's ProjectX vendor through the core; a server "Local" added to the
/// vendor's server list points it at the gateway. ProjectX's Connect has no licence check.
/// </summary>
public sealed class ProjectXFixture : IDisposable
{
    public const string User = "trader", Password = "secret";
    public static readonly DateTime Minute = new(2024, 3, 4, 14, 30, 0, DateTimeKind.Utc);

    public ProjectXTestServer Server { get; } = new(User, Password);
    public Connection Connection { get; }

    public ProjectXFixture()
    {
        Server.AddAccount(7001, "PX-EVAL-7001", 50_000);
        Server.AddAccount(7002, "PX-HIDDEN", 1_000, isVisible: false);
        Server.AddContract(new Contract("CON.F.US.EP.H25", "ESH5", "E-mini S&P 500: March 2025", 0.25, 12.5));
        Server.AddContract(new Contract("CON.F.US.MES.H25", "MESH5", "Micro E-mini S&P 500: March 2025", 0.25, 1.25));
        Server.AddBars("CON.F.US.EP.H25", 2, 1, new Bar(Minute, 5000, 5002.25, 4999.5, 5001, 320), new Bar(Minute.AddMinutes(1), 5001, 5003, 5000.75, 5002.5, 210));
        Server.AddPosition(900, 7001, "CON.F.US.EP.H25", true, 2, 4998.75);
        if (!ProjectXUtils.AvailableServers.Any(s => s.Name == "Local"))
            ProjectXUtils.AvailableServers.Add(new ProjectXUtils.ProjectXServer("Local", Server.RestEndpoint, Server.MarketHub, Server.UserHub));

        Core.Instance.Initialize();
        Connection = CreateConnection(Password);
        var result = Connection.Connect();
        Assert.True(result.Success, result.Message);
    }

    public static Connection CreateConnection(string password)
    {
        var info = Core.Instance.Connections.ConnectionsInfo.Single(i => i.VendorName == "ProjectX");
        var local = new SelectItem("Local", "Local");
        info.Settings = new List<SettingItem>
        {
            new SettingItemGroup("ConnectionGroup", new List<SettingItem>
            {
                new SettingItemString("Username", User),
                new SettingItemPassword("Password", new PasswordHolder(password)),
                new SettingItemSelectorLocalized("Server", local, new List<SelectItem> { local })
            })
        };
        return Core.Instance.Connections.CreateConnection(info);
    }

    public Symbol Symbol(string id) => Connection.BusinessObjects.Symbols.Single(s => s.Id == id);

    public static void WaitFor(Func<bool> condition, string what)
        => Assert.True(SpinWait.SpinUntil(condition, TimeSpan.FromSeconds(60)), "Timed out waiting for " + what);

    public void Dispose()
    {
        Connection.Disconnect();
        Server.Dispose();
    }
}

[CollectionDefinition(Name)]
public sealed class ProjectXCollection : ICollectionFixture<ProjectXFixture>
{
    public const string Name = "ProjectX";
}

[Collection(ProjectXCollection.Name)]
public sealed class ProjectXVendorTests
{
    private readonly ProjectXFixture fixture;

    public ProjectXVendorTests(ProjectXFixture fixture) => this.fixture = fixture;

    [Fact]
    public void ConnectLoadsTheVisibleAccountsAndOpenPositions()
    {
        var account = fixture.Connection.BusinessObjects.Accounts.Single();
        Assert.Equal(("7001", 50_000d), (account.Id, account.Balance));

        var position = fixture.Connection.BusinessObjects.Positions.Single();
        Assert.Equal(("CON.F.US.EP.H25", Side.Buy, 2d, 4998.75), (position.Symbol.Id, position.Side, position.Quantity, position.OpenPrice));
    }

    [Fact]
    public void WrongPasswordIsRefusedWithTheLoginErrorText()
    {
        var result = ProjectXFixture.CreateConnection("wrong").Connect();

        Assert.False(result.Success);
        Assert.Equal("Invalid credentials", result.Message);
    }

    [Fact]
    public void EachListedRootKeepsOnlyItsOwnContracts()
    {
        var es = fixture.Symbol("CON.F.US.EP.H25");
        Assert.Equal(("ESH5", 0.25), (es.Name, es.TickSize));
        // "ES" also finds MESH5; it is listed once, under its own root MES
        Assert.Single(fixture.Connection.BusinessObjects.Symbols, s => s.Name == "MESH5");
    }

    [Fact]
    public void QuotesStreamFromTheMarketHub()
    {
        var es = fixture.Symbol("CON.F.US.EP.H25");
        var quotes = new List<Quote>();
        QuoteHandler onQuote = (_, q) => { lock (quotes) quotes.Add(q); };
        es.NewQuote += onQuote;
        try
        {
            ProjectXFixture.WaitFor(() => fixture.Server.IsQuoteSubscribed("CON.F.US.EP.H25"), "the quote subscription");
            ProjectXFixture.WaitFor(() =>
            {
                fixture.Server.PublishQuote("CON.F.US.EP.H25", 5001.25m, 5001.5m, 5001.25m);
                lock (quotes) return quotes.Count > 0;
            }, "a quote");
            Assert.Equal((5001.25, 5001.5), (quotes[0].Bid, quotes[0].Ask));
        }
        finally
        {
            es.NewQuote -= onQuote;
        }
    }

    [Fact]
    public void MinuteBarsLoadOldestFirst()
    {
        var bars = fixture.Symbol("CON.F.US.EP.H25").GetHistory(Period.MIN1, ProjectXFixture.Minute, ProjectXFixture.Minute.AddMinutes(2)).Cast<HistoryItemBar>().ToArray();

        Assert.Equal(2, bars.Length);
        Assert.Equal((ProjectXFixture.Minute, 5000d, 5002.25, 4999.5, 5001d, 320d), (bars[0].TimeLeft, bars[0].Open, bars[0].High, bars[0].Low, bars[0].Close, bars[0].Volume));
        Assert.Equal(5002.5, bars[1].Close);
    }
}
