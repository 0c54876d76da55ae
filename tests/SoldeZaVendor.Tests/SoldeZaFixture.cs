using SoldeZaServer;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace SoldeZaVendor.Tests;

/// <summary>
/// One replacement SoldeZa server for all tests, the core initialized from the output folder (which holds the vendor
/// part), and one connected demo connection served by the vendor's demo trading implementation
/// (SoldeZaDemoTestVendor; the core never lists the parts' connections here, as that runs PrinoZo's guard), logged in
/// as the test user. The vendor's texts are hidden strings that are not decoded: its settings group is a marker
/// ("{냯}").
/// </summary>
public sealed class SoldeZaFixture : IDisposable
{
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

        SoldeZaDemoTestVendor.Server = new SoldeZa.API.SoldeZaConfig { BaseRestUrl = Server.RestUrl, BaseWebSocketUrl = Server.WebSocketUrl };
        Core.Instance.Initialize();
        Connection = CreateConnection(User, Password);
        var result = Connection.Connect();
        Assert.True(result.Success, result.Message);
    }

    /// <summary>A demo (logged-in) connection on the server.</summary>
    public static Connection CreateConnection(string user, string password)
    {
        var settings = new List<SettingItem>
        {
            new SettingItemGroup("{냯}", new List<SettingItem>
            {
                new SettingItemString(Vendor.LOGIN_PARAMETER_USER, user),
                new SettingItemPassword(Vendor.LOGIN_PARAMETER_PASSWORD, new PasswordHolder(password))
            })
        };
        return Core.Instance.Connections.CreateConnection(new ConnectionInfo
        {
            Name = SoldeZaDemoTestVendor.Name,
            VendorName = SoldeZaDemoTestVendor.Name,
            Settings = settings
        });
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
