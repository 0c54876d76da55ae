using System.Text.Json.Nodes;
using BitfinexServer;
using TradingPlatform.BusinessLayer;
using Connection = TradingPlatform.BusinessLayer.Connection;

namespace BitfinexVendor.Tests;

/// <summary>
/// One replacement Bitfinex API for the tests (spot BTC/USD and ETH/USD, the perpetual BTCF0:USTF0 with its status
/// history, labels, tickers, held trades), the core initialized from the output folder (which holds the vendor part)
/// and one connected connection made from the connection the vendor lists.
/// </summary>
public sealed class BitfinexFixture : IDisposable
{
    public const string Spot = "tBTCUSD";
    public const string Perp = "tBTCF0:USTF0";
    public static readonly DateTime HistoryStart = new(2024, 3, 4, 10, 0, 0, DateTimeKind.Utc);
    public static readonly long StartMs = new DateTimeOffset(HistoryStart).ToUnixTimeMilliseconds();

    public BitfinexTestServer Server { get; } = CreateServer();
    public Connection Connection { get; }

    public BitfinexFixture()
    {
        Core.Instance.Initialize();
        Connection = CreateConnection(Server);
        var result = Connection.Connect();
        Assert.True(result.Success, result.Message);
    }

    public static BitfinexTestServer CreateServer()
    {
        var server = new BitfinexTestServer { PageLimit = 2 };
        server.AddPair("btcusd", 5, 0.0006, 2000, true);
        server.AddPair("ethusd", 5, 0.004, 5000, false);
        server.AddPair("btcf0:ustf0", 5, 0.0002, 100, true);
        server.SetConfig("pub:map:currency:label", JsonNode.Parse("""[[["BTC","Bitcoin"],["USD","US Dollar"]]]"""));
        server.SetConfig("pub:list:pos:sym", JsonNode.Parse("""[["BTCF0:USTF0"]]"""));
        server.SetTicker(Spot, 100.4, 2, 100.6, 3, 1.5, 0.015, 100.5, 1000, 105, 95);
        server.SetTicker("tETHUSD", 3000, 1, 3001, 1, 10, 0.003, 3000.5, 50, 3100, 2900);
        server.SetTicker(Perp, 100.3, 5, 100.7, 5, 1, 0.01, 100.5, 700, 104, 96);
        server.AddStatus(Perp, StartMs + 30_000, 500, 100.1);
        server.AddStatus(Perp, StartMs + 90_000, 510, 100.2);
        server.AddStatus(Perp, StartMs + 290_000, 530, 100.4);
        foreach (var symbol in new[] { Spot, Perp })
        {
            server.AddTrade(symbol, 1, StartMs + 5_000, 1, 100);
            server.AddTrade(symbol, 2, StartMs + 30_000, -2, 104);
            server.AddTrade(symbol, 3, StartMs + 40_000, 1, 102);
            server.AddTrade(symbol, 4, StartMs + 70_000, -3, 101);
            server.AddTrade(symbol, 5, StartMs + 250_000, 1, 99);
        }

        return server;
    }

    /// <summary>A connection of the listed Bitfinex connection pointed at the server.</summary>
    public static Connection CreateConnection(BitfinexTestServer server)
    {
        var info = Core.Instance.Connections.ConnectionsInfo.Single(i => i.VendorName == "Bitfinex");
        var settings = BitfinexConnectionVendor.GetVendorMetaData().GetConnectionParameters();
        settings.GetItemByName("REST URL").Value = server.RestUrl;
        settings.GetItemByName("WS URL").Value = server.StreamUrl;
        return Core.Instance.Connections.CreateConnection(new ConnectionInfo
        {
            Name = info.Name + " " + Guid.NewGuid().ToString("N"),
            VendorName = info.VendorName,
            ConnectionId = info.ConnectionId,
            VendorAssembly = info.VendorAssembly,
            Settings = settings
        });
    }

    public static void WaitFor(Func<bool> condition, string what)
        => Assert.True(SpinWait.SpinUntil(condition, TimeSpan.FromSeconds(60)), "Timed out waiting for " + what);

    public void Dispose()
    {
        Connection.Disconnect();
        Server.Dispose();
    }
}

[CollectionDefinition(Name)]
public sealed class BitfinexCollection : ICollectionFixture<BitfinexFixture>
{
    public const string Name = "Bitfinex";
}
