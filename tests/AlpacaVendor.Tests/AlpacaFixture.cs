using AlpacaServer;
using TradingPlatform.BusinessLayer;

namespace AlpacaVendor.Tests;

/// <summary>
/// One replacement broker for all tests (AAPL, MSFT, NVDA and TSLA on NASDAQ, an untradable XYZ, AAPL trades and quote, an
/// account), the core initialized from the output folder, and one connected "Alpaca" connection whose settings carry
/// the keys and point the clients at the server.
/// </summary>
public sealed class AlpacaFixture : IDisposable
{
    public const string KeyId = "alpaca-key";
    public const string Secret = "alpaca-secret";
    public static readonly DateTime HistoryStart = new(2024, 3, 4, 15, 0, 0, DateTimeKind.Utc);

    public AlpacaTestServer Server { get; } = new(KeyId, Secret);
    public Connection Connection { get; }
    public Guid Aapl { get; }
    public Guid Msft { get; }
    public Guid Xyz { get; }
    public Guid Nvda { get; }
    public Guid Tsla { get; }

    public AlpacaFixture()
    {
        Aapl = Server.AddAsset("AAPL", "Apple Inc. Common Stock");
        Msft = Server.AddAsset("MSFT", "Microsoft Corporation Common Stock");
        Xyz = Server.AddAsset("XYZ", "Untradable Corp", exchange: "NYSE", tradable: false);
        Nvda = Server.AddAsset("NVDA", "NVIDIA Corporation Common Stock");
        Tsla = Server.AddAsset("TSLA", "Tesla, Inc. Common Stock");
        Server.AddTrade("AAPL", HistoryStart.AddSeconds(5), 170.10m, 100);
        Server.AddTrade("AAPL", HistoryStart.AddSeconds(40), 170.50m, 50);
        Server.AddTrade("AAPL", HistoryStart.AddSeconds(70), 169.90m, 30);
        Server.AddTrade("AAPL", HistoryStart.AddSeconds(130), 170.20m, 20);
        Server.AddTrade("MSFT", HistoryStart, 400m, 10);
        Server.SetQuote("AAPL", HistoryStart.AddMinutes(3), 170.00m, 200, 170.30m, 300);

        Core.Instance.Initialize();
        Connection = CreateConnection(Secret);
        var result = Connection.Connect();
        Assert.True(result.Success, result.Message);
    }

    /// <summary>A connection made from the connection the vendor lists, with the user's keys and the server's address.</summary>
    public Connection CreateConnection(string secret)
    {
        var info = Core.Instance.Connections.ConnectionsInfo.Single(i => i.VendorName == "Alpaca");
        return Core.Instance.Connections.CreateConnection(info, new List<SettingItem>
        {
            new SettingItemString("API key ID", KeyId),
            new SettingItemPassword("Secret key", new PasswordHolder(secret)),
            new SettingItemString("Server URL", Server.Url)
        });
    }

    public Symbol Symbol(Guid id) => Connection.BusinessObjects.GetSymbol(id.ToString());

    public static void WaitFor(Func<bool> condition, string what)
        => Assert.True(SpinWait.SpinUntil(condition, TimeSpan.FromSeconds(60)), "Timed out waiting for " + what);

    public void Dispose()
    {
        Connection.Disconnect();
        Server.Dispose();
    }
}

[CollectionDefinition(Name)]
public sealed class AlpacaCollection : ICollectionFixture<AlpacaFixture>
{
    public const string Name = "Alpaca";
}
