using PoloniexServer;
using TradingPlatform.BusinessLayer;

namespace PoloniexVendor.Tests;

/// <summary>
/// One replacement exchange for all tests (BTC, ETH, LTC, USDT and SOL; the pairs BTC_ETH, BTC_LTC, BTC_USDT and USDT_SOL with books,
/// trades and candles; balances), the core initialized from the output folder, and one connected connection whose
/// settings point the client at the server.
/// </summary>
public sealed class PoloniexFixture : IDisposable
{
    public const string ApiKey = "polo-key";
    public const string Secret = "polo-secret";
    public static readonly DateTime HistoryStart = new(2024, 1, 2, 10, 0, 0, DateTimeKind.Utc);

    public PoloniexExchange Server { get; } = new(ApiKey, Secret);
    public Connection Connection { get; }

    public PoloniexFixture()
    {
        Server.AddCurrency(28, "BTC");
        Server.AddCurrency(267, "ETH");
        Server.AddCurrency(125, "LTC");
        Server.AddCurrency(214, "USDT");
        Server.AddCurrency(300, "SOL");
        var eth = Server.AddPair(148, "BTC_ETH", 0.05);
        eth.Asks[0.0501] = 3;
        eth.Asks[0.0502] = 5;
        eth.Bids[0.0499] = 2;
        eth.Bids[0.0498] = 4;
        eth.Trades.Add((1, HistoryStart.AddSeconds(10), true, 0.050, 1));
        eth.Trades.Add((2, HistoryStart.AddSeconds(40), false, 0.052, 2));
        eth.Trades.Add((3, HistoryStart.AddSeconds(65), true, 0.051, 1));
        for (var i = 0; i < 4; i++)
            eth.Candles.Add((HistoryStart.AddMinutes(5 * i), 0.05 + i * 0.001, 0.06, 0.04, 0.051 + i * 0.001, 10 + i));
        var ltc = Server.AddPair(50, "BTC_LTC", 0.002);
        ltc.Asks[0.0021] = 10;
        ltc.Bids[0.0019] = 10;
        Server.AddPair(121, "BTC_USDT", 40000);
        var sol = Server.AddPair(301, "USDT_SOL", 165.275);
        sol.Asks[165.3] = 1;
        sol.Asks[165.35] = 5;
        sol.Bids[165.25] = 3;
        Server.SetBalance("BTC", 1.5, 0.5, 2);
        Server.SetBalance("ETH", 10, 0, 0.5);
        Server.SetBalance("USDT", 10000, 0, 0.25);
        Server.SetBalance("SOL", 4, 0, 0.008);

        Core.Instance.Initialize();
        Connection = BehindGuardPoloniexVendor.CreateConnection(Server.RestUrl, Server.StreamUrl, ApiKey, Secret);
        var result = Connection.Connect();
        Assert.True(result.Success, result.Message);
    }

    public void WaitFor(Func<bool> condition, string what)
        => Assert.True(SpinWait.SpinUntil(condition, TimeSpan.FromSeconds(60)), "Timed out waiting for " + what);

    public void Dispose()
    {
        Connection.Disconnect();
        Server.Dispose();
    }
}

[CollectionDefinition(Name)]
public sealed class PoloniexCollection : ICollectionFixture<PoloniexFixture>
{
    public const string Name = "Poloniex";
}
