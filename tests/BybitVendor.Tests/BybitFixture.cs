using ExchangeServers;
using TradingPlatform.BusinessLayer;

namespace BybitVendor.Tests;

/// <summary>
/// One replacement Bybit server for all tests, the core initialized from the output folder (which holds the vendor
/// part), and one connected trading connection served by the vendor's trading implementation (BybitTradingTestVendor;
/// the core never lists the parts' connections here, as that runs BybitVendor's guard). The connection's "REST URL"
/// and "WS URL" settings point it at the server. The vendor's resource texts are not in the repository: its setting
/// names are markers made from their names ("{connection}").
/// </summary>
public sealed class BybitFixture : IDisposable
{
    public const string ApiKey = "test-key";
    public const string Secret = "test-secret";

    public BybitServer Server { get; } = new(ApiKey, Secret);
    public Connection Connection { get; }

    public BybitFixture()
    {
        AddInstruments(Server);
        Server.SetBalance("BTC", 2);

        // The implementation connects 064's external history source, which looks its vendor up among all the
        // program's vendors; describing BybitVendor runs its guard and would end the test host. The core keeps the
        // first list of vendors it makes: made before the parts are loaded, it is empty, so the history source finds
        // no vendor and refuses (as it would anyway: its server is not here) and BybitVendor is never described.
        _ = Core.Instance.Vendors.Vendors;
        Core.Instance.Initialize();
        Connection = CreateConnection(Server, ApiKey, Secret);
        var result = Connection.Connect();
        Assert.True(result.Success, result.Message);
    }

    public static void AddInstruments(BybitServer server)
    {
        server.AddSpotInstrument("BTCUSDT", "BTC", "USDT", "0.01");
        server.AddSpotInstrument("ETHUSDT", "ETH", "USDT", "0.05");
        server.AddLinearInstrument("BTCUSDT", "BTC", "USDT", "0.1");
    }

    /// <summary>
    /// A trading connection (spot and linear contracts) with the user's key, on that server.
    /// (The vendor names its streams after the vendor, so two of its connections share them on one server.)
    /// </summary>
    public static Connection CreateConnection(BybitServer server, string apiKey, string secret)
    {
        var settings = new List<SettingItem>
        {
            new SettingItemGroup("{connection}", new List<SettingItem>
            {
                new SettingItemString("apiKey", apiKey),
                new SettingItemPassword("secretKey", new PasswordHolder(secret)),
                new SettingItemString("REST URL", server.HttpUrl),
                new SettingItemString("WS URL", server.WsUrl(string.Empty))
            })
        };
        return Core.Instance.Connections.CreateConnection(new ConnectionInfo
        {
            Name = BybitTradingTestVendor.Name,
            VendorName = BybitTradingTestVendor.Name,
            Settings = settings
        });
    }

    public void Dispose()
    {
        Connection.Disconnect();
        Server.Dispose();
    }
}

[CollectionDefinition(Name)]
public sealed class BybitCollection : ICollectionFixture<BybitFixture>
{
    public const string Name = "Bybit";
}
