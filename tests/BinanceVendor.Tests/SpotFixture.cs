using BinanceServer;
using TradingPlatform.BusinessLayer;

namespace BinanceVendor.Tests;

/// <summary>
/// One replacement exchange (BTCUSDT, ETHUSDT, BTCUSD_PERP) and one connected spot connection (the basic profile,
/// "{넁}"), its live endpoints pointed at the server. The WebSocket path the stream config appends is a hidden string
/// (its marker), so the stream endpoint ends in a query the marker lands in.
/// </summary>
public sealed class SpotFixture : IDisposable
{
    public BinanceTestServer Server { get; }

    public Connection Connection { get; }

    public SpotFixture()
    {
        Server = BinanceTestServer.StartAsync().GetAwaiter().GetResult();
        낗.SpotVendorBuilder.RestEndpoint = Server.BaseAddress;
        낗.SpotVendorBuilder.WssEndpoint = Server.StreamAddress + "?path=";

        Core.Instance.Initialize();
        var info = Core.Instance.Connections.ConnectionsInfo.Single(i => i.VendorName == "{냇}" && i.Name == "{넁}");
        Connection = Core.Instance.Connections.CreateConnection(info, info.Settings);
        var result = Connection.Connect();
        Assert.True(result.Success, result.Message);
    }

    public static void WaitFor(Func<bool> condition, string what)
        => Assert.True(SpinWait.SpinUntil(condition, TimeSpan.FromSeconds(60)), "Timed out waiting for " + what);

    public void Dispose()
    {
        Connection.Disconnect();
        Server.DisposeAsync().AsTask().GetAwaiter().GetResult();
    }
}

[CollectionDefinition(Name)]
public sealed class SpotCollection : ICollectionFixture<SpotFixture>
{
    public const string Name = "Binance spot";
}
