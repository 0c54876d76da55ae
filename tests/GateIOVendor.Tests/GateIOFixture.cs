using GateIOServer;
using TradingPlatform.BusinessLayer;

namespace GateIOVendor.Tests;

/// <summary>
/// One replacement Gate.io for all tests (BTC_USDT and ETH_USDT, SOL_USDC with a trade (its market orders' price where no book is fed), the BTC_USDT perpetual, the BTC-settled BTC_USD perpetual, minute candles and trades
/// of BTC_USDT, USDT and BTC spot balances, the USDT futures account), the part's endpoints pointed at it, the core initialized from the output
/// folder, and two connected connections: public (Autodetect) and private (Real, keyed).
/// </summary>
public sealed class GateIOFixture : IDisposable
{
    public const string ApiKey = "gate-key";
    public const string Secret = "gate-secret";
    public static readonly DateTime HistoryStart = new(2024, 1, 2, 10, 0, 0, DateTimeKind.Utc);

    public GateIOTestServer Server { get; } = new(ApiKey, Secret);
    public Connection Public { get; }
    public Connection Private { get; }

    public GateIOFixture()
    {
        Server.AuthMethod = global::a.ac.낧();
        Server.SignPrefix = global::a.ac.냷();
        Server.SignMiddle = global::a.ac.냊();
        Server.AddPair("BTC_USDT", "BTC", "USDT", 1, 4, 0.0001);
        Server.AddPair("ETH_USDT", "ETH", "USDT", 2, 3, 0.001);
        Server.AddContract("BTC_USDT", 0.0001, 0.1);
        Server.AddContract("BTC_USD", 0, 0.1, "btc");
        Server.AddSpotCandle("BTC_USDT", "1m", HistoryStart, 100, 106, 99, 105, 3);
        Server.AddSpotCandle("BTC_USDT", "1m", HistoryStart.AddMinutes(1), 105, 105, 102, 103, 1);
        Server.AddSpotTrade("BTC_USDT", HistoryStart.AddSeconds(10), 100, 1, "buy");
        Server.AddSpotTrade("BTC_USDT", HistoryStart.AddSeconds(40), 105, 2, "sell");
        Server.AddPair("SOL_USDC", "SOL", "USDC", 2, 2, 0.01);
        Server.AddSpotTrade("SOL_USDC", HistoryStart, 20, 1, "buy");
        Server.SetSpotAccount("USDT", 900, 100);
        Server.SetSpotAccount("BTC", 0.5);
        Server.SetFuturesAccount(2500, 2400);

        APISettingsFactory.RestEndpoint = APISettingsFactory.TestNetRestEndpoint = Server.HttpUrl;
        APISettingsFactory.SpotWebsocketEndpoint = Server.SpotWsUrl;
        APISettingsFactory.FuturesUsdtWebsocketEndpoint = APISettingsFactory.TestNetFuturesWebsocketEndpoint = Server.FuturesUsdtWsUrl;
        APISettingsFactory.FuturesBtcWebsocketEndpoint = Server.WsUrl("/v4/ws/btc");

        Core.Instance.Initialize();
        Public = BehindGuardGateIOVendor.CreateConnection();
        var result = Public.Connect();
        Assert.True(result.Success, result.Message);
        Private = BehindGuardGateIOVendor.CreateConnection(ApiKey, Secret, "pass");
        result = Private.Connect();
        Assert.True(result.Success, result.Message);
    }

    /// <summary>The private connection's spot account and its USDT-settled futures account (the exchange keeps them apart).</summary>
    public CryptoAccount SpotAccount => (CryptoAccount)Private.BusinessObjects.GetAccount("Gate.io " + ApiKey);
    public CryptoAccount FuturesAccount => (CryptoAccount)Private.BusinessObjects.GetAccount("Gate.io " + ApiKey + " usdt");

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
public sealed class GateIOCollection : ICollectionFixture<GateIOFixture>
{
    public const string Name = "Gate.io";
}
