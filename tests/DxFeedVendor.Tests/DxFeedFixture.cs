using DxFeedServer;
using DxFeedVendor.SessionsManagers;
using TradingPlatform.BusinessLayer;

namespace DxFeedVendor.Tests;

/// <summary>
/// One replacement dxFeed for all tests (the E-mini root /ES:XCME with two contracts, minute candles and trades of the
/// front one, a user), the part's service addresses pointed at it, the core initialized from the output folder, and
/// one connected connection.
/// </summary>
public sealed class DxFeedFixture : IDisposable
{
    public const string Login = "dx-user";
    public const string Password = "dx-pass";
    public const string Front = "/ESH25:XCME";
    public static readonly DateTime HistoryStart = new(2024, 1, 2, 15, 0, 0, DateTimeKind.Utc);

    public DxFeedTestServer Server { get; } = new();
    public Connection Connection { get; }

    public DxFeedFixture()
    {
        Server.AddUser(Login, Password);
        Server.AddProfile(("TYPE", "PRODUCT"), ("SYMBOL", "/ES:XCME"), ("DESCRIPTION", "E-mini S&P 500"), ("EXCHANGES", "XCME"), ("CURRENCY", "USD"), ("TRADING_HOURS", "CME(name=CME)"));
        Server.AddProfile(("TYPE", "FUTURE"), ("SYMBOL", Front), ("DESCRIPTION", "E-mini S&P 500 Mar 2025"), ("EXCHANGES", "XCME"), ("CURRENCY", "USD"),
            ("PRODUCT", "/ES:XCME"), ("MULTIPLIER", "50"), ("EXPIRATION", "2025-03-21"), ("MMY", "202503"), ("PRICE_INCREMENTS", "0.25"), ("TRADING_HOURS", "CME(name=CME)"));
        Server.AddProfile(("TYPE", "FUTURE"), ("SYMBOL", "/ESM25:XCME"), ("DESCRIPTION", "E-mini S&P 500 Jun 2025"), ("EXCHANGES", "XCME"), ("CURRENCY", "USD"),
            ("PRODUCT", "/ES:XCME"), ("MULTIPLIER", "50"), ("EXPIRATION", "2025-06-20"), ("MMY", "202506"), ("PRICE_INCREMENTS", "0.25"), ("TRADING_HOURS", "CME(name=CME)"));
        for (var i = 0; i < 3; i++)
            Server.AddCandle(new DxFeedTestServer.Candle(Front, HistoryStart.AddMinutes(i), 5000 + i, 5002 + i, 4999 + i, 5001 + i, 100 + i, 10));
        Server.AddTrade(new DxFeedTestServer.Trade(Front, HistoryStart.AddSeconds(5), 5000.25, 2, "Buy"));
        Server.AddTrade(new DxFeedTestServer.Trade(Front, HistoryStart.AddSeconds(9), 5000.5, 1, "Sell"));

        DxFeedRealVendor.IpfUrl = Server.IpfUrl;
        DxFeedClient.CandledataProdUrl = Server.CandledataUrl;
        DxFeedSymbolSessionsManager.REQUEST_URI = Server.ScheduleUrl;
        DxFeedScreenerManager.GET_OPERANDS_PRODUCTION_ENDPOINT = Server.ScreenerConfigUrl;
        DxFeedScreenerManager.GET_FILTERED_SNAPSHOT_PRODUCTION_ENDPOINT = Server.ScreenerSnapshotUrl;

        Core.Instance.Initialize();
        Connection = BehindGuardDxFeedVendor.CreateConnection(Server.TokenUrl, Server.FeedAddress, Login, Password);
        var result = Connection.Connect();
        Assert.True(result.Success, result.Message);
    }

    public void WaitFor(Func<bool> condition, string what)
        => Assert.True(SpinWait.SpinUntil(condition, TimeSpan.FromSeconds(60)), "Timed out waiting for " + what);

    public void Dispose()
    {
        Connection.Disconnect();
        Server.Dispose();
    }
}

[CollectionDefinition(Name)]
public sealed class DxFeedCollection : ICollectionFixture<DxFeedFixture>
{
    public const string Name = "DxFeed";
}
