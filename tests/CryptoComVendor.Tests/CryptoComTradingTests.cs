using System.Collections.Concurrent;
using CryptoComVendor.Protocol.V2;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace CryptoComVendor.Tests;

/// <summary>
/// The simulated connection's trading and account jobs: TradingCompositeVendor over the part's trading vendor
/// (DerivativeTradingClient, CryptoComTradingVendor) with the user stream on; two accounts of the replacement exchange trade with each other.
/// </summary>
public class CryptoComTradingTests : IDisposable
{
    private readonly CryptoComServer.CryptoComServer server = new();
    private readonly ConcurrentQueue<Message> messages = new();
    private readonly List<Vendor> vendors = new();

    public void Dispose()
    {
        vendors.ForEach(v => v.Disconnect());
        server.Dispose();
    }

    private ClientSettings Settings => new ClientSettings { RestUrl = server.Url, MarketWebsocketUrl = server.WsUrl, UserWebsocketUrl = server.WsUrl };

    private TradingCompositeVendor Connect(string key, string secret, bool listen = true)
    {
        var (vendor, result) = Open(key, secret, listen);
        Assert.True(result.State == ConnectionState.Connected, result.Message);
        vendor.OnConnected(CancellationToken.None);
        return vendor;
    }

    // WebSocket4Net 0.15.1 (the served version) now and then never opens a loopback socket (about 1 in 300 opens, seen
    // without the vendor too); the part's socket gives up after 60 s, and the connection is then made once more.
    private (TradingCompositeVendor, ConnectionResult) Open(string key, string secret, bool listen)
    {
        for (int attempt = 0; ; attempt++)
        {
            var vendor = new TradingCompositeVendor(new DerivativeTradingClient(new DerivativePrivateApi(key, secret, Settings)));
            vendors.Add(vendor);
            if (listen)
                vendor.NewMessage += (_, e) => messages.Enqueue(e.Message);
            var result = vendor.Connect(new ConnectRequestParameters());
            if (attempt > 0 || result.Message != global::CryptoComVendor.API.Connection.Constants.CannotConnectMessage)
                return (vendor, result);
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

    private static TradingOperationResult Order(Vendor vendor, Side side, double price, double quantity, string type = null) =>
        vendor.PlaceOrder(new PlaceOrderRequestParameters
            { SymbolId = "BTC_USDT", Side = side, OrderTypeId = type ?? a.o.낗(), TimeInForce = TimeInForce.GTC, Price = price, Quantity = quantity });

    // Connect loads the account's balance and its resting orders over the signed REST calls.
    [Fact]
    public void ConnectLoadsBalanceAndPendingOrders()
    {
        string id = Order(Connect("key1", "secret1", false), Side.Buy, 99, 1).OrderId;

        var vendor = Connect("key1", "secret1");
        var balance = Assert.Single(vendor.GetCryptoAssetBalances(CancellationToken.None));
        Assert.Equal(Assert.Single(vendor.GetAccounts(CancellationToken.None)).AccountId, balance.AccountId);
        Assert.Equal(("USDT", 10000, 10000 - 99.0), (balance.AssetId, balance.TotalBalance, balance.AvailableBalance));
        var pending = Assert.Single(vendor.GetPendingOrders(CancellationToken.None));
        Assert.Equal((id, OrderStatus.Opened, Side.Buy, 99.0), (pending.OrderId, pending.Status, pending.Side, pending.Price));
    }

    // A fill comes back on the user stream as the trade (with its fee), a closed order, the position and the balance.
    [Fact]
    public void FillReachesTheCoreAsTradeClosedOrderPositionAndBalance()
    {
        var vendor = Connect("key1", "secret1");
        Assert.Equal(TradingOperationResultStatus.Success, Order(Connect("key2", "secret2", false), Side.Sell, 101, 1).Status);

        string id = Order(vendor, Side.Buy, 101, 1).OrderId;

        var trade = Wait<MessageTrade>(t => t.OrderId == id);
        Assert.Equal((101, 1, Side.Buy, 0.101), (trade.Price, trade.Quantity, trade.Side, Math.Round(trade.Fee.Value, 6)));
        Wait<MessageCloseOrder>(c => c.OrderId == id);
        Assert.Equal(OrderStatus.Filled, Wait<MessageOrderHistory>(h => h.OrderId == id).Status);
        var position = Wait<MessageOpenPosition>(p => p.SymbolId == "BTC_USDT");
        Assert.Equal((Side.Buy, 1, 101), (position.Side, position.Quantity, position.OpenPrice));
        Wait<MessageCryptoAssetBalances>(b => Math.Abs(b.TotalBalance - (10000 - 0.101)) < 1e-9);
        Assert.Single(vendor.GetPositions(CancellationToken.None));
        Assert.Empty(vendor.GetPendingOrders(CancellationToken.None));
    }

    // Fault: a resting order's partial fill pushed no balance, so its fee never reached the core until the order left the book.
    [Fact]
    public void PartialFillOfARestingOrderPushesTheBalance()
    {
        var vendor = Connect("key1", "secret1");
        Order(vendor, Side.Sell, 101, 2);

        Order(Connect("key2", "secret2", false), Side.Buy, 101, 1);

        Wait<MessageCryptoAssetBalances>(b => Math.Abs(b.TotalBalance - (10000 - 0.101)) < 1e-9 && Math.Abs(b.AvailableBalance - (10000 - 0.101 - 101)) < 1e-9);
    }

    // A position brought back to flat by an opposite trade is closed on the user stream.
    [Fact]
    public void OppositeTradeClosesThePosition()
    {
        var vendor = Connect("key1", "secret1");
        var other = Connect("key2", "secret2", false);
        Order(other, Side.Sell, 101, 1);
        Order(vendor, Side.Buy, 101, 1);
        Wait<MessageOpenPosition>(p => p.SymbolId == "BTC_USDT");
        Order(other, Side.Buy, 100, 1);

        Assert.Equal(TradingOperationResultStatus.Success, Order(vendor, Side.Sell, 0, 1, a.o.낙()).Status);

        Wait<MessageClosePosition>(p => p.PositionId == "BTC_USDT");
        Assert.Empty(vendor.GetPositions(CancellationToken.None));
        // 1 lost on the round trip and the two fees (0.101 + 0.1)
        Wait<MessageCryptoAssetBalances>(b => Math.Abs(b.TotalBalance - (10000 - 1.201)) < 1e-9);
    }

    // A resting order cancelled through the client the composite routes its symbol to is closed on the user stream.
    [Fact]
    public void CancelledOrderIsClosedOnTheUserStream()
    {
        var vendor = Connect("key1", "secret1");
        string id = Order(vendor, Side.Buy, 99, 1).OrderId;
        Wait<MessageOpenOrder>(o => o.OrderId == id && o.Status == OrderStatus.Opened);

        var client = vendor.GetClient(vendor.GetExchangeSymbol("BTC_USDT"));
        Assert.Equal(TradingOperationResultStatus.Success, client.CancelOrder(new CancelOrderRequestParameters { OrderId = id }).Status);

        Wait<MessageCloseOrder>(c => c.OrderId == id);
        Assert.Equal(OrderStatus.Cancelled, Wait<MessageOrderHistory>(h => h.OrderId == id).Status);
        Assert.Empty(vendor.GetPendingOrders(CancellationToken.None));
    }

    // The account's trades come back from the trade history with their fees.
    [Fact]
    public void TradeHistoryListsTheAccountsTrades()
    {
        var vendor = Connect("key1", "secret1");
        Order(Connect("key2", "secret2", false), Side.Sell, 101, 2);
        string first = Order(vendor, Side.Buy, 101, 1).OrderId, second = Order(vendor, Side.Buy, 101, 1).OrderId;

        var trades = vendor.GetTrades(new TradesHistoryRequestParameters { From = DateTime.UtcNow.AddHours(-1), To = DateTime.UtcNow.AddHours(1) });

        Assert.Equal(new[] { first, second }, trades.Select(t => t.OrderId).OrderBy(o => o));
        Assert.All(trades, t => Assert.Equal(0.101, Math.Round(t.Fee.Value, 6)));
    }

    // The order history lists the account's orders that left the book, with their final status.
    [Fact]
    public void OrderHistoryListsFilledAndCancelledOrders()
    {
        var vendor = Connect("key1", "secret1");
        Order(Connect("key2", "secret2", false), Side.Sell, 101, 1);
        string filled = Order(vendor, Side.Buy, 101, 1).OrderId, cancelled = Order(vendor, Side.Buy, 99, 1).OrderId;
        vendor.GetClient(vendor.GetExchangeSymbol("BTC_USDT")).CancelOrder(new CancelOrderRequestParameters { OrderId = cancelled });

        var history = vendor.GetOrdersHistory(new OrdersHistoryRequestParameters { From = DateTime.UtcNow.AddHours(-1), To = DateTime.UtcNow.AddHours(1) });

        Assert.Equal(new[] { (filled, OrderStatus.Filled), (cancelled, OrderStatus.Cancelled) },
            history.Select(h => (h.OrderId, h.Status)).OrderBy(h => h.OrderId));
    }

    // Fault: the replacement exchange wrote a market order's limit_price as null, which the part reads as a number: its
    // user.order pushes failed to parse, so it never closed, and the order history read failed as a whole.
    [Fact]
    public void MarketOrderClosesAndIsListedInTheOrderHistory()
    {
        var vendor = Connect("key1", "secret1");
        Order(Connect("key2", "secret2", false), Side.Sell, 101, 1);

        string id = Order(vendor, Side.Buy, 0, 1, a.o.낙()).OrderId;

        Wait<MessageCloseOrder>(c => c.OrderId == id);
        var history = vendor.GetOrdersHistory(new OrdersHistoryRequestParameters { From = DateTime.UtcNow.AddHours(-1), To = DateTime.UtcNow.AddHours(1) });
        Assert.Equal(OrderStatus.Filled, Assert.Single(history, h => h.OrderId == id).Status);
    }

    // Fault: the trade history's progress over full pages went below its start (it took end - to as the distance walked).
    [Fact]
    public void TradeHistoryProgressGrowsOverFullPages()
    {
        var vendor = Connect("key1", "secret1", false);
        DateTime from = DateTime.UtcNow.AddMinutes(-1);
        for (int i = 0; i < 51; i++)
        {
            Order(vendor, Side.Sell, 101, 1);
            Order(vendor, Side.Buy, 101, 1);
        }
        var reports = new ConcurrentQueue<float>();

        var trades = vendor.GetTrades(new TradesHistoryRequestParameters
            { From = from, To = DateTime.UtcNow.AddMinutes(1), Progress = new SyncProgress(reports.Enqueue) });

        Assert.True(trades.Count >= 102);
        Assert.True(reports.Count >= 2);
        Assert.All(reports, p => Assert.InRange(p, 0, 100));
        Assert.Equal(100, reports.Last());
    }

    private sealed class SyncProgress(Action<float> report) : IProgress<float>
    {
        public void Report(float value) => report(value);
    }

    // A wrong secret is refused when the user stream is authorised, and the connection fails with the reason.
    [Fact]
    public void WrongSecretFailsTheUserStreamsAuthorisation()
    {
        var (_, result) = Open("key1", "other", false);

        Assert.Equal(ConnectionState.Failed, result.State);
        Assert.Equal("bad signature", result.Message);
    }

    // An order the exchange refuses fails with the exchange's message.
    [Fact]
    public void RefusedOrderFailsWithTheExchangesMessage()
    {
        var vendor = Connect("key1", "secret1");

        var refused = Order(vendor, Side.Buy, 101, 0);

        Assert.Equal(TradingOperationResultStatus.Failure, refused.Status);
        Assert.Contains("invalid quantity", refused.Message);
        Assert.Empty(server.Orders);
    }

    // The order entry's limit type, placed by its listed id, reaches the exchange as a limit with its price (ids were plain, PlaceOrder compared hidden ones).
    [Fact]
    public void ListedLimitTypeIdPlacesALimitOrder()
    {
        var vendor = Connect("key1", "secret1", false);
        var limit = vendor.GetAllowedOrderTypes(CancellationToken.None).Single(t => t.Behavior == OrderTypeBehavior.Limit);

        var placed = Order(vendor, Side.Buy, 99, 1, limit.Id);

        Assert.Equal(TradingOperationResultStatus.Success, placed.Status);
        Assert.Equal(99.0, (double)server.Orders[placed.OrderId]["price"]);
        Assert.Equal("LIMIT", (string)server.Orders[placed.OrderId]["order_type"]);
    }
}
