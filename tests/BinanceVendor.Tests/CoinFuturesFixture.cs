using BinanceServer;
using TradingPlatform.BusinessLayer;

namespace BinanceVendor.Tests;

/// <summary>
/// The COIN-M futures profile ("{낛}") connected to its own replacement exchange: the builder's live endpoints pointed at
/// the server's /dapi routes (its portfolio-margin ones at /papi), and the rebate lookup (which the COIN-M client sends to the USDT-M host) at its /fapi one.
/// The contract filter keeps contracts whose status equals one of two hidden strings: the server reports the first's
/// marker ("{넌넍}") as the status text it stands for.
/// </summary>
public sealed class CoinFuturesFixture : IDisposable
{
    public const string Profile = "{낛}";

    public BinanceTestServer Server { get; }

    public Connection Connection { get; }

    public CoinFuturesFixture()
    {
        Server = BinanceTestServer.StartAsync().GetAwaiter().GetResult();
        Server.CoinContractStatus = "{넌넍}";
        낗.CoinFuturesVendorBuilder.RestEndpoint = Server.BaseAddress;
        낗.CoinFuturesVendorBuilder.WssEndpoint = Server.StreamAddress + "?path=";
        낗.CoinFuturesVendorBuilder.PortfolioMarginRestEndpoint = Server.BaseAddress;
        낗.CoinFuturesVendorBuilder.PortfolioMarginWssEndpoint = Server.StreamAddress + "?path=";
        BinanceAPI.Clients.BinanceCoinMFuturesTradingClient.RebatesEndpoint = Server.BaseAddress;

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
public sealed class CoinFuturesCollection : ICollectionFixture<CoinFuturesFixture>
{
    public const string Name = "Binance COIN-M futures";
}
