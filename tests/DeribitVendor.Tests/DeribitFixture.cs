using DeribitServer;
using Newtonsoft.Json.Linq;
using TradingPlatform.BusinessLayer;

namespace DeribitVendor.Tests;

/// <summary>
/// One replacement exchange for all tests (BTC, ETH and USDC, 1.5 BTC on the account; the perpetual, one dated future
/// and a call on it; bars and trades of the perpetual, its mark price), the core initialized from the output folder, and
/// one connected connection to it.
/// </summary>
public sealed class DeribitFixture : IDisposable
{
    public const string ClientId = "deribit-id";
    public const string Secret = "deribit-secret";
    public static readonly DateTime HistoryStart = new(2024, 1, 2, 10, 0, 0, DateTimeKind.Utc);
    public static readonly DateTime Expiry = new(2024, 12, 27, 8, 0, 0, DateTimeKind.Utc);

    public DeribitExchange Server { get; } = new(ClientId, Secret);
    public Connection Connection { get; }

    public DeribitFixture()
    {
        Server.AddCurrency("BTC", "Bitcoin", 4);
        Server.AddCurrency("ETH", "Ethereum", 4);
        Server.AddCurrency("USDC", "USD Coin", 2);
        Server.SetBalance("BTC", 1.5m);
        Server.SetMarkPrice("BTC-PERPETUAL", 40000);
        Server.AddInstrument("BTC", DeribitExchange.FutureKind, Instrument("BTC-PERPETUAL", "future", 0.5m, 10, 32503680000000, "perpetual"));
        Server.AddInstrument("BTC", DeribitExchange.FutureKind, Instrument("BTC-27DEC24", "future", 2.5m, 10, new DateTimeOffset(Expiry).ToUnixTimeMilliseconds(), "month"));
        var call = Instrument("BTC-27DEC24-50000-C", "option", 0.0005m, 0.1m, new DateTimeOffset(Expiry).ToUnixTimeMilliseconds(), "month");
        call["option_type"] = "call";
        call["strike"] = 50000;
        Server.AddInstrument("BTC", DeribitExchange.OptionKind, call);
        for (var i = 0; i < 3; i++)
            Server.AddBar("BTC-PERPETUAL", HistoryStart.AddMinutes(i), 42000 + i, 42100 + i, 41900 + i, 42050 + i, 10 + i);
        Server.AddTrade("BTC-PERPETUAL", HistoryStart.AddSeconds(5), 42000, 10, true);
        Server.AddTrade("BTC-PERPETUAL", HistoryStart.AddSeconds(30), 42010.5m, 20, false);

        Core.Instance.Initialize();
        Connection = BehindGuardDeribitVendor.CreateConnection(Server.Url, ClientId, Secret);
        var result = Connection.Connect();
        Assert.True(result.Success, result.Message);
    }

    private static JObject Instrument(string name, string kind, decimal tick, decimal minAmount, long expiration, string settlement) => new()
    {
        ["instrument_name"] = name, ["kind"] = kind, ["base_currency"] = "BTC", ["quote_currency"] = "USD", ["settlement_currency"] = "BTC",
        ["tick_size"] = tick, ["min_trade_amount"] = minAmount, ["contract_size"] = 10, ["is_active"] = true,
        ["expiration_timestamp"] = expiration, ["creation_timestamp"] = 1700000000000, ["settlement_period"] = settlement,
        ["maker_commission"] = 0.0001, ["taker_commission"] = 0.0005, ["max_leverage"] = 50
    };

    public void WaitFor(Func<bool> condition, string what)
        => Assert.True(SpinWait.SpinUntil(condition, TimeSpan.FromSeconds(60)), "Timed out waiting for " + what);

    public void Dispose()
    {
        Connection.Disconnect();
        Server.Dispose();
    }
}

[CollectionDefinition(Name)]
public sealed class DeribitCollection : ICollectionFixture<DeribitFixture>
{
    public const string Name = "Deribit";
}
