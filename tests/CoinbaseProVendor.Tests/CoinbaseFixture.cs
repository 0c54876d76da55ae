using CoinbaseServer;
using TradingPlatform.BusinessLayer;

namespace CoinbaseProVendor.Tests;

/// <summary>
/// One replacement service for all tests (two products, three currencies, held trades of BTC-USD for history, a
/// book for ETH-USD), the vendor pointed at it by its address variables, the core initialized from the output folder
/// (which holds the part) and one connected connection.
/// </summary>
public sealed class CoinbaseFixture : IDisposable
{
    public static readonly DateTime HistoryStart = new(2024, 1, 2, 10, 0, 0, DateTimeKind.Utc);

    public CoinbaseTestServer Server { get; } = new();
    public Connection Connection { get; }

    public CoinbaseFixture()
    {
        Environment.SetEnvironmentVariable("COINBASE_PRO_REST_URL", Server.RestUrl);
        Environment.SetEnvironmentVariable("COINBASE_PRO_WS_URL", Server.FeedUrl);

        Server.AddProduct("BTC-USD", "BTC", "USD", 0.01, 0.00000001, 0.0001, 280);
        Server.AddProduct("ETH-USD", "ETH", "USD", 0.01, 0.00001, 0.001, 2800);
        Server.AddCurrency("BTC", "Bitcoin", 0.00000001, 0.00000001);
        Server.AddCurrency("ETH", "Ether", 0.00000001, 0.00000001);
        Server.AddCurrency("USD", "United States Dollar", 0.01, 0.01);

        // Minute 10:00: 100 -> 104 -> 102; minute 10:01: 103 -> 101; minute 10:03: 105 (10:02 has none).
        Server.AddTrade("BTC-USD", HistoryStart.AddSeconds(5), 100, 1, "buy");
        Server.AddTrade("BTC-USD", HistoryStart.AddSeconds(20), 104, 2, "sell");
        Server.AddTrade("BTC-USD", HistoryStart.AddSeconds(50), 102, 0.5, "buy");
        Server.AddTrade("BTC-USD", HistoryStart.AddSeconds(70), 103, 1, "sell");
        Server.AddTrade("BTC-USD", HistoryStart.AddSeconds(110), 101, 3, "buy");
        Server.AddTrade("BTC-USD", HistoryStart.AddSeconds(200), 105, 1, "sell");

        Server.SetBookLevel("ETH-USD", "buy", 2000, 1.5);
        Server.SetBookLevel("ETH-USD", "buy", 1999.5, 4);
        Server.SetBookLevel("ETH-USD", "sell", 2000.5, 2);

        Core.Instance.Initialize();
        Connection = ListedCoinbaseVendor.CreateConnection();
        var result = Connection.Connect();
        Assert.True(result.Success, result.Message);
    }

    public void Dispose()
    {
        Connection.Disconnect();
        Server.Dispose();
    }
}

[CollectionDefinition(Name)]
public sealed class CoinbaseCollection : ICollectionFixture<CoinbaseFixture>
{
    public const string Name = "Coinbase";
}
