using BinanceServer;
using TradingPlatform.BusinessLayer;

namespace BinanceVendor.Tests;

/// <summary>
/// The USDT-M futures profile ("{낫}") connected to its own replacement exchange: the builder's endpoints pointed at the
/// server's /fapi routes (the stream path the config appends is a hidden string: a query the marker lands in).
/// </summary>
public sealed class UsdtFuturesFixture : IDisposable
{
    public const string Profile = "{낫}";

    public BinanceTestServer Server { get; }

    public Connection Connection { get; }

    public UsdtFuturesFixture()
    {
        Server = BinanceTestServer.StartAsync().GetAwaiter().GetResult();
        낗.UsdtFuturesVendorBuilder.RestEndpoint = Server.BaseAddress;
        낗.UsdtFuturesVendorBuilder.WssEndpoint = Server.StreamAddress + "?path=";

        Core.Instance.Initialize();
        Connection = Connect(new List<SettingItem>());
    }

    public Connection Connect(IList<SettingItem> settings)
    {
        var info = Core.Instance.Connections.ConnectionsInfo.Single(i => i.VendorName == "{냇}" && i.Name == Profile);
        var connection = Core.Instance.Connections.CreateConnection(info, settings.Count == 0 ? info.Settings : settings);
        var result = connection.Connect();
        Assert.True(result.Success, result.Message + " | " + string.Join(", ", Server.Requests.TakeLast(6)));
        return connection;
    }

    public void Dispose()
    {
        Connection.Disconnect();
        Server.DisposeAsync().AsTask().GetAwaiter().GetResult();
    }
}

[CollectionDefinition(Name)]
public sealed class UsdtFuturesCollection : ICollectionFixture<UsdtFuturesFixture>
{
    public const string Name = "Binance USDT-M futures";
}
