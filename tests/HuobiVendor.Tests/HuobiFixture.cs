global using ConnectionOptions = HuobiGlobalFullVendor.Settings.HuobiVendorSettings;
global using Settings = HuobiGlobalFullVendor.HuobiGlobalVendor.Settings;
using HuobiGlobalFullVendor;
using HuobiServer;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace HuobiVendor.Tests;

/// <summary>
/// The replacement exchange (spot BTC/USDT and an offline pair, two BTC quarterly futures, the BTC-USDT linear and
/// BTC-USD inverse swaps, trades for candles, a spot account) and the URI builders' hosts pointed at it. Build*
/// create the composites HuobiGlobalVendor.Connect creates in simple and advanced mode, from the same builders.
/// </summary>
public sealed class HuobiFixture : IDisposable
{
    public const string ApiKey = "key-1";
    public const string Secret = "secret-1";
    public static readonly DateTime Start = new(2024, 5, 6, 10, 0, 0, DateTimeKind.Utc);

    public HuobiTestServer Server { get; } = new(ApiKey, Secret);

    public HuobiFixture()
    {
        Core.Instance.Initialize();
        Server.AddSpotSymbol("btcusdt", "btc", "usdt", 2, 6, 0.0001);
        Server.AddSpotSymbol("oldusdt", "old", "usdt", 4, 2, 1, state: "offline");
        Server.AddContract("futures", "BTC", "BTC240628", 100, 0.01, deliveryDate: "20240628");
        Server.AddContract("futures", "BTC", "BTC240927", 100, 0.01, deliveryDate: "20240927");
        Server.AddContract("linear", "BTC", "BTC-USDT", 0.001, 0.1, tradePartition: "USDT");
        Server.AddContract("inverse", "BTC", "BTC-USD", 100, 0.1);
        foreach (var symbol in new[] { "btcusdt", "BTC-USDT" })
        {
            Server.AddTrade(symbol, Start.AddSeconds(5), 100, 1);
            Server.AddTrade(symbol, Start.AddSeconds(30), 104, 2);
            Server.AddTrade(symbol, Start.AddSeconds(70), 101, 3);
            Server.AddTrade(symbol, Start.AddSeconds(250), 99, 1);
        }
        Server.SetBalance("usdt", 1000);

        Settings.SpotRestUrl = Server.RestUrl;
        Settings.SpotWebSocketUrl = Server.SpotStreamUrl;
        Settings.SpotTradingWebSocketUrl = Server.SpotPrivateStreamUrl;
        Settings.DerivativesRestUrl = Server.RestUrl;
        Settings.DerivativesWebSocketUrl = Server.DerivativesStreamUrl;
    }

    internal static HuobiConnectors BuildSimple() => new(
        new HuobiSpotConnector(new HuobiApiConnection(Settings.SpotURI("HuobiGlobalVendor", "", null, null))),
        new HuobiFuturesConnector(new HuobiApifConnection(Settings.FuturesURI("HuobiGlobalVendor", "", null, null))),
        new HuobiSwapConnector(new HuobiApisConnection(Settings.SwapLinearURI("HuobiGlobalVendor", "", null, null))),
        new HuobiSwapReverseConnector(new HuobiApiiConnection(Settings.SwapInverseURI("HuobiGlobalVendor", "", null, null))));

    internal static HuobiTradingConnectors BuildAdvanced(string secret = Secret, ConnectionOptions options = null) => new(options ?? new ConnectionOptions(),
        new HuobiSpotTradingConnector(new HuobiTradingApiConnection(Settings.SpotURI("HuobiGlobalVendor", "", ApiKey, secret)), "VALUE"));

    public static ConnectionResult Connect(Vendor vendor) => vendor.Connect(new ConnectRequestParameters { CancellationToken = CancellationToken.None });

    public void Dispose() => Server.Dispose();
}
