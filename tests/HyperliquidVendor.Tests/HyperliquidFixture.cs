using HyperliquidServer;
using Nethereum.Signer;
using TradingPlatform.BusinessLayer;

namespace HyperliquidVendor.Tests;

/// <summary>
/// One replacement exchange for all tests (BTC and ETH perpetuals, a PURR/USDC spot pair, minute candles of BTC, a
/// wallet holding 2500 USDC and a short ETH position), the core initialized from the output folder (which holds the
/// vendor part), and one connected Info-mode connection whose settings point the vendor at the server. Tests that fill
/// orders (fills change the wallet's account and positions) take a server of their own, made the same way.
/// </summary>
public sealed class HyperliquidFixture : IDisposable
{
    public const string SecretKey = "0x4c0883a69102937d6231471b5dbb6204fe5129617082792ae468d01a3f362318";
    public static readonly string Wallet = new EthECKey(SecretKey).GetPublicAddress();
    public static readonly DateTime HistoryStart = new(2025, 3, 4, 10, 0, 0, DateTimeKind.Utc);

    public HyperliquidTestServer Server { get; } = CreateServer();
    public Connection Connection { get; }

    public static HyperliquidTestServer CreateServer()
    {
        var server = new HyperliquidTestServer(Wallet, 2500);
        server.AddPerpetual("BTC", 5, 40, 84000);
        server.AddPerpetual("ETH", 4, 25, 2000);
        server.AddToken("USDC", 0, 8);
        server.AddToken("PURR", 1, 0);
        server.AddPair("PURR/USDC", 1, 0, 0.2);
        server.AddCandle("BTC", "1m", HistoryStart, 84000, 84100, 83900, 84050, 12.5);
        server.AddCandle("BTC", "1m", HistoryStart.AddMinutes(1), 84050, 84200, 84000, 84150, 3);
        server.AddCandle("BTC", "1m", HistoryStart.AddMinutes(10), 84150, 84150, 84150, 84150, 1);
        server.AddPosition("ETH", -1.5, 1990);
        return server;
    }

    public HyperliquidFixture()
    {
        Core.Instance.Initialize();
        Connection = BehindGuardHyperliquidVendor.CreateConnection(Server.RestUrl, Server.StreamUrl);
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
public sealed class HyperliquidCollection : ICollectionFixture<HyperliquidFixture>
{
    public const string Name = "Hyperliquid";
}
