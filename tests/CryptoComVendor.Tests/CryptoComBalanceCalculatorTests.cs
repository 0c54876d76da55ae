using CryptoComVendor.Protocol.V2;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace CryptoComVendor.Tests;

using Core = TradingPlatform.BusinessLayer.Core;

/// <summary>
/// The simulated connection's composite (TradingCompositeVendor over the spot trading client, key1) as the vendor of a
/// core connection, as CryptoComVendor hands it on behind its guard; the server's address is set by the test.
/// </summary>
internal sealed class CryptoComTradingTestVendor : TradingCompositeVendor
{
    public const string Name = "Crypto.com (trading composite)";

    internal static ClientSettings Settings;

    public CryptoComTradingTestVendor() : base(new SpotTradingClient(new SpotPrivateApi("key1", "secret1", Settings), false)) { }

    public static VendorMetaData GetVendorMetaData() => new() { VendorName = Name };
}

/// <summary>The order entry's balance calculator, as it gets it: from the listed order type's factory (the connection's vendor).</summary>
public sealed class CryptoComBalanceCalculatorTests : IDisposable
{
    private readonly CryptoComServer.CryptoComServer server = new();
    private Connection connection;

    public void Dispose()
    {
        connection?.Disconnect();
        server.Dispose();
    }

    // Job: the slider of a BTC_USDT buy at 100 set to 25 % of the 10000 USDT the spot account holds buys 25 BTC (2500 USDT).
    [Fact]
    public void BuysBalanceShare_SetsTheQuantity()
    {
        CryptoComTradingTestVendor.Settings = new ClientSettings { RestUrl = server.Url, MarketWebsocketUrl = server.WsUrl, UserWebsocketUrl = server.WsUrl };
        Core.Instance.Initialize();
        // WebSocket4Net now and then never opens a loopback socket; the connection is then made once more.
        for (int attempt = 0; ; attempt++)
        {
            connection = Core.Instance.Connections.CreateConnection(new ConnectionInfo { Name = $"{CryptoComTradingTestVendor.Name} {Guid.NewGuid():N}", VendorName = CryptoComTradingTestVendor.Name });
            var result = connection.Connect();
            if (result.Success || attempt > 0 || result.Message != global::CryptoComVendor.API.Connection.Constants.CannotConnectMessage)
            {
                Assert.True(result.Success, result.Message);
                break;
            }
        }
        var symbol = connection.BusinessObjects.GetSymbol("BTC_USDT");
        var account = connection.BusinessObjects.Accounts.Single();
        var limit = symbol.GetAlowedOrderTypes(OrderTypeUsage.Order).Single(t => t.Behavior == OrderTypeBehavior.Limit);
        using var calculator = Assert.IsType<냶.CryptoComBalanceCalculator>(limit.BalanceCalculatorFactory.Invoke(symbol, account));
        SettingItem[] form = { new SettingItemDouble("Quantity"), new SettingItemDouble("Total"), new SettingItemDouble("Balance percent") };
        var order = new PlaceOrderRequestParameters { Symbol = symbol, Account = account, Side = Side.Buy, OrderTypeId = limit.Id, Price = 100, Quantity = 1 };

        calculator.Populate(form, order);
        form.GetItemByName("Balance percent").Value = 25d;
        calculator.OnOrderSettingChanged("Balance percent", order);

        Assert.Equal((25d, 2500d), (calculator.Quantity, calculator.Total));
        Assert.Equal((25d, 2500d), ((double)form.GetItemByName("Quantity").Value, (double)form.GetItemByName("Total").Value));
    }
}
