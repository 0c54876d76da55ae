using ExchangeServers;
using TradingPlatform.BusinessLayer;

namespace DeltaVendor.Tests;

/// <summary>
/// One replacement Delta Exchange for all tests (a BTC perpetual with held trades for history, an ETH perpetual for the
/// stream, a spot pair, a USD balance), the core initialized from the output folder (which holds the vendor part),
/// and one connected keyed (trading) connection whose settings point the vendor at the server.
/// </summary>
public sealed class DeltaFixture : IDisposable
{
    public const string ApiKey = "delta-key";
    public const string Secret = "delta-secret";
    public static readonly DateTime HistoryStart = new(2024, 1, 2, 10, 0, 0, DateTimeKind.Utc);

    public DeltaServer Server { get; } = new(ApiKey, Secret);
    public Connection Connection { get; }

    public DeltaFixture()
    {
        Server.AddAsset(1, "BTC", "Bitcoin", 8);
        Server.AddAsset(2, "ETH", "Ether", 8);
        Server.AddAsset(3, "USD", "US Dollar", 6);
        Server.AddPerpetual(27, "BTCUSD", "Bitcoin Perpetual", 1, 3, 0.5, 0.001);
        Server.AddPerpetual(29, "ETHUSD", "Ether Perpetual", 2, 3, 0.05, 0.01);
        Server.AddSpot(30, "BTC_USD", "Bitcoin spot", 1, 3, 0.1);
        Server.SetBalance(3, 1000);
        Server.AddTrade("BTCUSD", HistoryStart.AddSeconds(10), 100, 1, true);
        Server.AddTrade("BTCUSD", HistoryStart.AddSeconds(40), 105, 2, false);
        Server.AddTrade("BTCUSD", HistoryStart.AddSeconds(65), 103, 1, true);

        Core.Instance.Initialize();
        Connection = BehindGuardDeltaVendor.CreateConnection(Server.RestUrl, Server.StreamUrl, ApiKey, Secret);
        var result = Connection.Connect();
        Assert.True(result.Success, result.Message);
    }

    public void WaitFor(Func<bool> condition, string what)
        => Assert.True(SpinWait.SpinUntil(condition, TimeSpan.FromSeconds(60)), "Timed out waiting for " + what + " " + string.Join(" / ", Server.Sessions.Select(s => string.Join(";", (HashSet<string>)s.State.GetValueOrDefault("subscriptions") ?? new HashSet<string>()))));

    public void Dispose()
    {
        Connection.Disconnect();
        Server.Dispose();
    }
}

[CollectionDefinition(Name)]
public sealed class DeltaCollection : ICollectionFixture<DeltaFixture>
{
    public const string Name = "Delta";
}
