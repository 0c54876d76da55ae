using KrakenServer;
using TradingPlatform.BusinessLayer;

namespace KrakenVendor.Tests;

/// <summary>
/// One replacement Kraken public API for all tests (two assets, BTC/USD and ETH/USD pairs with held trades for
/// history, a BTC/USD book and bid/ask rows), the core initialized from the output folder (which holds the vendor part),
/// the client's base-URL field pointed at the server, and one connected connection.
/// </summary>
public sealed class KrakenFixture : IDisposable
{
    public static readonly DateTime HistoryStart = new(2024, 1, 2, 10, 0, 0, DateTimeKind.Utc);

    public KrakenTestServer Server { get; } = new();
    public Connection Connection { get; }

    public KrakenFixture()
    {
        Server.AddAsset("XXBT", "XBT", 10);
        Server.AddAsset("ZUSD", "USD", 4);
        Server.AddAsset("XETH", "ETH", 10);
        Server.AddPair("XETHZUSD", "ETHUSD", "XETH", "ZUSD", 2, 8);
        Server.AddPair("XXBTZUSD", "BTCUSD", "XXBT", "ZUSD", 1, 8);
        Server.AddPair("XXBTZUSD.d", "BTCUSD.d", "XXBT", "ZUSD", 1, 8);
        Server.AddTrade("XXBTZUSD", HistoryStart.AddSeconds(10), 100, 1, true);
        Server.AddTrade("XXBTZUSD", HistoryStart.AddSeconds(40), 105, 2, false);
        Server.AddTrade("XXBTZUSD", HistoryStart.AddSeconds(65), 103, 1, true);
        Server.AddBidAsk("XXBTZUSD", HistoryStart, 99, 101);
        Server.SetBook("XXBTZUSD", HistoryStart, new[] { (100.5m, 2m), (100m, 5m) }, new[] { (101m, 1m), (101.5m, 3m) });

        global::KrakenAPI.KrakenApiClient.BaseUrl = Server.BaseUrl;
        Core.Instance.Initialize();
        Connection = BehindGuardKrakenVendor.CreateConnection();
        var result = Connection.Connect();
        Assert.True(result.Success, result.Message);
    }

    public static void WaitFor(Func<bool> condition, string what)
        => Assert.True(SpinWait.SpinUntil(condition, TimeSpan.FromSeconds(60)), "Timed out waiting for " + what);

    public void Dispose()
    {
        Connection.Disconnect();
        Server.Dispose();
    }
}

[CollectionDefinition(Name)]
public sealed class KrakenCollection : ICollectionFixture<KrakenFixture>
{
    public const string Name = "Kraken";
}
