using KuCoinServer;
using TradingPlatform.BusinessLayer;

namespace KuCoinVendor.Tests;

/// <summary>
/// One replacement KuCoin for all tests (BTC-USDT and ETH-USDT, minute klines and trades of BTC-USDT, a perpetual and a dated futures contract, USDT and BTC
/// trade balances, USDT and XBT futures wallets), the core initialized from the output folder (which holds the vendor part), and two connected
/// connections whose settings point the vendor at the server: a public one (spot and futures) and a private (keyed, spot) one.
/// </summary>
public sealed class KuCoinFixture : IDisposable
{
    public const string ApiKey = "kc-key";
    public const string Secret = "kc-secret";
    public const string Passphrase = "kc-pass";
    public static readonly DateTime HistoryStart = new(2024, 1, 2, 10, 0, 0, DateTimeKind.Utc);

    public KuCoinTestServer Server { get; } = new(ApiKey, Secret, Passphrase);
    public Connection Public { get; }
    public Connection Private { get; }

    public KuCoinFixture()
    {
        Server.AddSymbol("BTC-USDT", "BTC", "USDT", 0.00001, 10000, 0.00000001, 0.1);
        Server.AddSymbol("ETH-USDT", "ETH", "USDT", 0.0001, 10000, 0.0000001, 0.01);
        Server.AddCandle("BTC-USDT", "1min", HistoryStart, 100, 105, 106, 99, 3, 310);
        Server.AddCandle("BTC-USDT", "1min", HistoryStart.AddMinutes(1), 105, 103, 105, 102, 1, 103);
        Server.AddTrade("BTC-USDT", HistoryStart.AddSeconds(10), 100, 1, "buy");
        Server.AddTrade("BTC-USDT", HistoryStart.AddSeconds(40), 105, 2, "sell");
        Server.AddContract("XBTUSDTM", "XBT", "USDT", 0.001, 1, 0.1, 1000000);
        Server.AddContract("XBTMH25", "XBT", "USD", -1, 1, 1, 1000000, new DateTime(2025, 3, 28, 12, 0, 0, DateTimeKind.Utc));
        Server.AddCandle("XBTUSDTM", "1", HistoryStart, 40000, 40100, 40200, 39900, 12, 0);
        Server.SetAccount("USDT", "trade", 1000, 0);
        Server.SetAccount("BTC", "trade", 0.5, 0.1);
        Server.SetAccount("USDT", "main", 50, 0);
        Server.SetFuturesAccount("USDT", 500, 400, 50, 10);
        Server.SetFuturesAccount("XBT", 0.02, 0.02, 0, 0);

        Core.Instance.Initialize();
        Public = BehindGuardKuCoinVendor.CreateConnection(Server.HttpUrl, Server.HttpUrl);
        var result = Public.Connect();
        Assert.True(result.Success, result.Message);
        Private = BehindGuardKuCoinVendor.CreateConnection(Server.HttpUrl, string.Empty, ApiKey, Secret, Passphrase);
        result = Private.Connect();
        Assert.True(result.Success, result.Message);
    }

    public void WaitFor(Func<bool> condition, string what)
        => Assert.True(SpinWait.SpinUntil(condition, TimeSpan.FromSeconds(60)), "Timed out waiting for " + what);

    public void Dispose()
    {
        Public.Disconnect();
        Private.Disconnect();
        Server.Dispose();
    }
}

[CollectionDefinition(Name)]
public sealed class KuCoinCollection : ICollectionFixture<KuCoinFixture>
{
    public const string Name = "KuCoin";
}
