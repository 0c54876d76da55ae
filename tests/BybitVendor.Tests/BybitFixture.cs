using ExchangeServers;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace BybitVendor.Tests;

/// <summary>
/// One replacement Bybit server for all tests, the core initialized from the output folder (which holds the vendor
/// part), and one connected trading ("local") connection of the vendor's listed connection. The connection's
/// "REST URL" and "WS URL" settings point the vendor at the server. The vendor's resource texts are not in the
/// repository: its setting names and selector values are markers made from their names ("{connection}", "{local}").
/// </summary>
public sealed class BybitFixture : IDisposable
{
    public const string VendorName = "Bybit V5";
    public const string ApiKey = "test-key";
    public const string Secret = "test-secret";

    public BybitServer Server { get; } = new(ApiKey, Secret);
    public Connection Connection { get; }

    public BybitFixture()
    {
        AddInstruments(Server);
        Server.SetBalance("BTC", 2);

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
    /// A trading connection made from the connection the vendor lists: spot and linear contracts, with the user's key, on
    /// that server.
    /// (The vendor names its streams after the vendor, so two of its connections share them on one server.)
    /// </summary>
    public static Connection CreateConnection(BybitServer server, string apiKey, string secret)
    {
        var info = Core.Instance.Connections.ConnectionsInfo.Single(i => i.VendorName == VendorName);
        var userSettings = new List<SettingItem>
        {
            new SettingItemGroup("{connection}", new List<SettingItem>
            {
                new SettingItemString(Vendor.CONNECTION, "{local}"),
                new SettingItemString("apiKey", apiKey),
                new SettingItemPassword("secretKey", new PasswordHolder(secret)),
                new SettingItemString("REST URL", server.HttpUrl),
                new SettingItemString("WS URL", server.WsUrl(string.Empty))
            }),
            new SettingItemGroup("{trading}", new List<SettingItem>
            {
                new SettingItemBoolean("{inverseTrading}", false),
                new SettingItemBoolean("{optionsTrading}", false)
            })
        };
        return Core.Instance.Connections.CreateConnection(info, userSettings);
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
