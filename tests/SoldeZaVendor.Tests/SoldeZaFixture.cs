using SoldeZaServer;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace SoldeZaVendor.Tests;

/// <summary>
/// One replacement SoldeZa server for all tests, the core initialized from the output folder (which holds the vendor
/// part), and one connected demo connection of the vendor's listed connection, logged in as the test user. The
/// connection's "REST URL" and "WS URL" settings point the vendor at the server. The vendor's texts are hidden
/// strings that are not decoded: its name, group and connection-kind values are markers ("{냎}", "{냯}", "{납}").
/// </summary>
public sealed class SoldeZaFixture : IDisposable
{
    public const string VendorName = "{냎}";
    public const string User = "trader";
    public const string Password = "secret-1";

    public SoldeZaExchangeServer Server { get; } = SoldeZaExchangeServer.StartAsync().GetAwaiter().GetResult();
    public Connection Connection { get; }

    /// <summary>The minute the server's history trades fall in (see LoadsMinuteBars).</summary>
    public static readonly DateTime HistoryStart = new(2024, 1, 2, 10, 0, 0, DateTimeKind.Utc);

    public SoldeZaFixture()
    {
        Server.AddAsset("BTC", "Bitcoin", 8);
        Server.AddAsset("ETH", "Ether", 8);
        Server.AddAsset("EUR", "Euro", 2);
        Server.AddPair("BTCEUR");
        Server.AddPair("ETHEUR");
        Server.AddTrade("BTCEUR", 40000, 0.5, HistoryStart.AddSeconds(10));
        Server.AddTrade("BTCEUR", 40100, 0.25, HistoryStart.AddSeconds(50));
        Server.AddTrade("BTCEUR", 39900, 1, HistoryStart.AddMinutes(2).AddSeconds(5));
        Server.PublishTick("BTCEUR", 41000, 41010);
        Server.PublishTick("ETHEUR", 2000, 2001);

        Core.Instance.Initialize();
        Connection = CreateConnection(Server, User, Password);
        var result = Connection.Connect();
        Assert.True(result.Success, result.Message);
    }

    /// <summary>A demo (logged-in) connection made from the connection the vendor lists, on that server.</summary>
    public static Connection CreateConnection(SoldeZaExchangeServer server, string user, string password)
    {
        var info = Core.Instance.Connections.ConnectionsInfo.Single(i => i.VendorName == VendorName);
        var userSettings = new List<SettingItem>
        {
            new SettingItemGroup("{냯}", new List<SettingItem>
            {
                new SettingItemString(Vendor.CONNECTION, "{납}"),
                new SettingItemString(Vendor.LOGIN_PARAMETER_USER, user),
                new SettingItemPassword(Vendor.LOGIN_PARAMETER_PASSWORD, new PasswordHolder(password)),
                new SettingItemString("REST URL", server.RestUrl),
                new SettingItemString("WS URL", server.WebSocketUrl)
            })
        };
        return Core.Instance.Connections.CreateConnection(info, userSettings);
    }

    public void Dispose()
    {
        Connection.Disconnect();
        Server.DisposeAsync().AsTask().GetAwaiter().GetResult();
    }
}

[CollectionDefinition(Name)]
public sealed class SoldeZaCollection : ICollectionFixture<SoldeZaFixture>
{
    public const string Name = "SoldeZa";
}
