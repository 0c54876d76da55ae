using System.Reflection;
using ExchangeServers;
using HistoryGatewayServer;
using TradingPlatform.BusinessLayer;

namespace BybitVendor.Tests;

/// <summary>
/// One replacement Bybit server for all tests, the core initialized from the output folder (which holds the vendor
/// part), and one connected trading connection served by the vendor's trading implementation (BybitTradingTestVendor;
/// the core never lists the parts' connections here, as that runs BybitVendor's guard). The connection's "REST URL"
/// and "WS URL" settings point it at the server. The vendor's resource texts are not in the repository: its setting
/// names are markers made from their names ("{connection}"). A history cache server (stubs/HistoryGatewayServer) lists
/// BTCUSDT_SPOT among its instruments for Bybit's feed (ETHUSDT_SPOT under another feed).
/// </summary>
public sealed class BybitFixture : IDisposable
{
    public const string ApiKey = "test-key";
    public const string Secret = "test-secret";

    public BybitServer Server { get; } = new(ApiKey, Secret);
    public DayFilesServer History { get; } = new();
    public IList<SettingItem> HistoryVendorSettings { get; }
    public Connection Connection { get; }

    public BybitFixture()
    {
        AddInstruments(Server);
        History.AddFile("instruments", "Id,Name,LocalId,FeedName\nH1,BTC/USDT,BTCUSDT_SPOT,{BybitFeedName} spot\nH2,ETH/USDT,ETHUSDT_SPOT,other feed\n");
        Server.SetBalance("BTC", 2);
        Server.SetBalance("USDT", 1019);

        // The implementation connects 064's external history source, which looks its vendor (016's history vendor) up
        // among all the program's vendors; describing BybitVendor runs its guard and would end the test host. The core
        // keeps the first list of vendors it makes: it is made here from the history vendor alone (the vendor types
        // it reads are set to that one before the parts are loaded), its gateway endpoint pointed at the history server. Its day files are cached under a fresh temp folder.
        var temp = Path.Combine(Path.GetTempPath(), "BybitVendorTests-" + Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(temp);
        Environment.SetEnvironmentVariable("TMPDIR", temp);
        typeof(ConnectionsManager).GetField("vendorTypes", BindingFlags.NonPublic | BindingFlags.Instance)!
            .SetValue(Core.Instance.Connections, new[] { typeof(ZalteVik.ZalteVik) });
        HistoryVendorSettings = Core.Instance.Vendors.Vendors.Single().ConnectionParameters;
        HistoryVendorSettings.GetItemByPath("AdditionalParametersGroup", "Gateway endpoint").Value = History.BaseUrl;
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
        History.Dispose();
    }
}

[CollectionDefinition(Name)]
public sealed class BybitCollection : ICollectionFixture<BybitFixture>
{
    public const string Name = "Bybit";
}
