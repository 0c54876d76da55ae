using System.Reflection;
using IQFeedServer;
using IQFeedVendor;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using IQFeedClient;
using IQVendor = IQFeedVendor.IQFeedVendor;

namespace IQFeedVendor.Tests;

/// <summary>
/// The feed client's stand-in with two stocks, an index, exchanges, security types, a book, trades and daily bars; the
/// vendor's sockets pointed at it (host and ports), the client process not started; one vendor connected behind the
/// licence check, with the messages it pushes collected.
/// </summary>
public sealed class IQFeedFixture : IDisposable
{
    public static readonly DateTime Start = new(2024, 1, 2, 10, 0, 0);

    public FeedClientStandIn Server { get; } = new();
    public IQVendor Vendor { get; }
    internal IQFeedConnection Connection { get; }
    public List<Message> Pushed { get; } = new();

    public IQFeedFixture()
    {
        Server.Exchanges[5] = "NYSE";
        Server.Exchanges[7] = "NASDAQ";
        Server.SecurityTypes[1] = "NYSE";
        Server.SecurityTypes[2] = "OPT";
        Server.SecurityTypes[6] = "INDEX";
        Server.Symbols["AAPL"] = new FeedSymbol { Symbol = "AAPL", ExchangeId = 7, TypeId = 1, Description = "APPLE INC", Bid = 100, BidSize = 5, Ask = 101, AskSize = 7, Open = 99 };
        Server.Symbols["AAL"] = new FeedSymbol { Symbol = "AAL", ExchangeId = 5, TypeId = 1, Description = "AMERICAN AIRLINES" };
        Server.Symbols["SPX.XO"] = new FeedSymbol { Symbol = "SPX.XO", ExchangeId = 5, TypeId = 6, Description = "S&P 500 INDEX" };
        var aapl = Server.Symbols["AAPL"];
        aapl.Orders[1] = ("Bid", 100, 5, "NSDQ");
        aapl.Orders[2] = ("Bid", 100, 3, "ARCA");
        aapl.Orders[3] = ("Ask", 101, 7, "NSDQ");
        foreach (var (sec, price, size) in new[] { (5, 100.0, 10L), (30, 100.5, 20L), (65, 101.0, 5L), (70, 100.8, 5L), (130, 100.2, 1L) })
            aapl.Trades.Add((Start.AddSeconds(sec), price, size, 100, 101, 1));
        for (var d = 0; d < 10; d++)
            aapl.Days.Add((new DateTime(2024, 1, 1).AddDays(d), 100 + d, 102 + d, 99 + d, 101 + d, 1000 + d, 0));

        IQFeedEndpoints.Host = "127.0.0.1";
        IQFeedEndpoints.PortOverrides[5009] = Server.Level1Port;
        IQFeedEndpoints.PortOverrides[9100] = Server.LookupPort;
        IQFeedEndpoints.PortOverrides[9200] = Server.Level2Port;
        IQFeedEndpoints.PortOverrides[9300] = Server.AdminPort;
        IQFeedConnection.StartClientProcess = false;

        Vendor = new IQVendor();
        Vendor.NewMessage += (_, e) => { lock (Pushed) Pushed.Add(e.Message); };
        Connection = BehindGuard.Connect(Vendor);
    }

    public T[] PushedOf<T>() where T : Message
    {
        lock (Pushed)
            return Pushed.OfType<T>().ToArray();
    }

    public static void WaitFor(Func<bool> condition, string what)
        => Assert.True(SpinWait.SpinUntil(condition, TimeSpan.FromSeconds(60)), "Timed out waiting for " + what);

    public void Dispose()
    {
        Vendor.Disconnect();
        Server.Dispose();
    }
}

/// <summary>
/// IQFeedVendor.Connect after its licence check (which refuses here): the level 2 setting's default, the vendor's
/// message handler on its connection, then the connection's Connect. The version check that follows in Connect compares with a minimum version held in a
/// hidden string (a marker, not a version), so it is not run.
/// </summary>
public static class BehindGuard
{
    internal static IQFeedConnection Connect(IQVendor vendor)
    {
        // Connect reads "Use aggregated level2" from the settings; missing, it counts as true.
        typeof(IQVendor).GetField("includeAggregatedLevel2", BindingFlags.NonPublic | BindingFlags.Instance)!.SetValue(vendor, true);
        var connection = (IQFeedConnection)typeof(IQVendor).GetField("parcer", BindingFlags.NonPublic | BindingFlags.Instance)!.GetValue(vendor)!;
        connection.AddMessageHandler((Action<BaseClientLibraryMessage>)Delegate.CreateDelegate(typeof(Action<BaseClientLibraryMessage>), vendor, "OnMessage"));
        connection.Connect("user", "password", CancellationToken.None);
        return connection;
    }
}

[CollectionDefinition(Name)]
public sealed class IQFeedCollection : ICollectionFixture<IQFeedFixture>
{
    public const string Name = "IQFeed";
}
