using System.Collections.Concurrent;
using CryptoComVendor.Protocol.V2;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace CryptoComVendor.Tests;

/// <summary>
/// The spot account of the simulated connection: TradingCompositeVendor over SpotTradingClient (the part's
/// multi-account connector) with its user stream on; two accounts of the replacement exchange trade with each other.
/// </summary>
public class CryptoComSpotAccountTests : IDisposable
{
    private readonly CryptoComServer.CryptoComServer server = new(spot: true);
    private readonly ConcurrentQueue<Message> messages = new();
    private readonly List<Vendor> vendors = new();

    public void Dispose()
    {
        vendors.ForEach(v => v.Disconnect());
        server.Dispose();
    }

    // WebSocket4Net now and then never opens a loopback socket; the connection is then made once more.
    private TradingCompositeVendor Connect(string key, bool listen = true)
    {
        for (int attempt = 0; ; attempt++)
        {
            var settings = new ClientSettings { RestUrl = server.Url, MarketWebsocketUrl = server.WsUrl, UserWebsocketUrl = server.WsUrl };
            var vendor = new TradingCompositeVendor(new SpotTradingClient(new SpotPrivateApi(key, key.Replace("key", "secret"), settings), false));
            vendors.Add(vendor);
            if (listen)
                vendor.NewMessage += (_, e) => messages.Enqueue(e.Message);
            var result = vendor.Connect(new ConnectRequestParameters());
            if (attempt > 0 || result.Message != global::CryptoComVendor.API.Connection.Constants.CannotConnectMessage)
            {
                Assert.True(result.State == ConnectionState.Connected, result.Message);
                vendor.OnConnected(CancellationToken.None);
                return vendor;
            }
            vendor.Disconnect();
            vendors.Remove(vendor);
        }
    }

    private T Wait<T>(Func<T, bool> match) where T : Message
    {
        for (int i = 0; i < 600; i++, Thread.Sleep(100))
            if (messages.OfType<T>().FirstOrDefault(match) is T found)
                return found;
        throw new TimeoutException(typeof(T).Name);
    }

    private static string Order(Vendor vendor, Side side, double price) =>
        vendor.PlaceOrder(new PlaceOrderRequestParameters
            { SymbolId = "BTC_USDT", Side = side, OrderTypeId = OrderType.Limit, TimeInForce = TimeInForce.GTC, Price = price, Quantity = 1 }).OrderId;

    // Connect loads the spot balances and the resting orders, marked as spot orders.
    [Fact]
    public void ConnectLoadsSpotBalancesAndOrders()
    {
        string id = Order(Connect("key1", false), Side.Buy, 99);

        var vendor = Connect("key1");

        var balance = Assert.Single(vendor.GetCryptoAssetBalances(CancellationToken.None));
        Assert.Equal(("USDT", 10000, 10000 - 99.0), (balance.AssetId, balance.TotalBalance, balance.AvailableBalance));
        var pending = Assert.Single(vendor.GetPendingOrders(CancellationToken.None));
        Assert.Equal((id, OrderStatus.Opened), (pending.OrderId, pending.Status));
        Assert.Contains(pending.AdditionalInfoItems, i => i.Id == "spot_order");
    }

    // A spot fill arrives on the user stream as the trade (fee in its currency), the filled order and the balances
    // (fault: only the fee was booked: the quote currency paid nothing for the bought product, which was not added).
    [Fact]
    public void SpotFillReachesTheCoreOverTheUserStream()
    {
        var vendor = Connect("key1");
        Order(Connect("key2", false), Side.Sell, 101);

        string id = Order(vendor, Side.Buy, 101);

        var trade = Wait<MessageTrade>(t => t.OrderId == id);
        Assert.Equal((101, 1, 0.101, "USDT"), (trade.Price, trade.Quantity, Math.Round(trade.Fee.Value, 6), trade.Fee.AssetID));
        Wait<MessageCloseOrder>(c => c.OrderId == id);
        Assert.Equal(OrderStatus.Filled, Wait<MessageOrderHistory>(h => h.OrderId == id).Status);
        Wait<MessageCryptoAssetBalances>(b => b.AssetId == "USDT" && Math.Abs(b.TotalBalance - (10000 - 101.101)) < 1e-9);
        Wait<MessageCryptoAssetBalances>(b => b.AssetId == "BTC" && b.TotalBalance == 1);
        var balances = vendor.GetCryptoAssetBalances(CancellationToken.None);
        Assert.Equal(10000 - 101.101, balances.Single(b => b.AssetId == "USDT").TotalBalance, 9);
        Assert.Equal(1, balances.Single(b => b.AssetId == "BTC").TotalBalance);
    }

    // The spot trade history is asked day by day over the range and lists the account's fills.
    [Fact]
    public void SpotTradeHistoryListsTheFills()
    {
        var vendor = Connect("key1", false);
        Order(Connect("key2", false), Side.Sell, 101);
        string id = Order(vendor, Side.Buy, 101);

        var trades = vendor.GetTrades(new TradesHistoryRequestParameters { From = DateTime.UtcNow.AddDays(-1), To = DateTime.UtcNow.AddHours(1) });

        Assert.Equal(id, Assert.Single(trades).OrderId);
    }
}
