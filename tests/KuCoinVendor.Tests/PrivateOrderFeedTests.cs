using System.Text.Json.Nodes;
using TradingPlatform.BusinessLayer;

namespace KuCoinVendor.Tests;

/// <summary>The private order feed (bullet-private token, order-change topic) behind the guard.</summary>
[Collection(KuCoinCollection.Name)]
public sealed class PrivateOrderFeedTests
{
    private readonly KuCoinFixture fixture;

    public PrivateOrderFeedTests(KuCoinFixture fixture) => this.fixture = fixture;

    private Order Place(double quantity)
    {
        var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
        {
            Symbol = fixture.Private.BusinessObjects.GetSymbol("ETH-USDT"), Account = fixture.Private.BusinessObjects.Accounts.Single(),
            Side = Side.Sell, OrderTypeId = OrderType.Limit, Price = 2100, Quantity = quantity, TimeInForce = TimeInForce.GTC
        });
        Assert.Equal(TradingOperationResultStatus.Success, placed.Status);
        fixture.WaitFor(() => Core.Instance.GetOrderById(placed.OrderId, fixture.Private.Id) != null, "the order");
        return Core.Instance.GetOrderById(placed.OrderId, fixture.Private.Id);
    }

    [Fact]
    public void FillsAndAnExchangeCancelReachTheCore()
    {
        var trades = new List<Trade>();
        var removed = new List<Order>();
        Action<Trade> onTrade = t => { lock (trades) trades.Add(t); };
        Action<Order> onRemoved = o => { lock (removed) removed.Add(o); };
        Core.Instance.TradeAdded += onTrade;
        Core.Instance.OrderRemoved += onRemoved;
        try
        {
            fixture.WaitFor(() => fixture.Server.IsSubscribed("/spotMarket/tradeOrders") && fixture.Server.IsSubscribed("/account/balance"), "the private topics");
            var balances = Assert.IsType<CryptoAccount>(fixture.Private.BusinessObjects.Accounts.Single()).Balances;
            double Total(string asset) => balances.FirstOrDefault(b => b.AssetId == asset)?.TotalBalance ?? 0;
            var (eth, usdt) = (Total("ETH"), Total("USDT"));
            var order = Place(2);
            fixture.Server.Fill(order.Id, 2100.5, 0.5);
            fixture.WaitFor(() => { lock (trades) return order.FilledQuantity == 0.5 && trades.Any(t => t.OrderId == order.Id); }, "the partial fill");
            // Fault: the exchange's fill of a resting limit order was not booked into the trade accounts.
            fixture.WaitFor(() => Total("ETH") == eth - 0.5 && Total("USDT") == usdt + 1050.25, "the fill in the balances");
            var trade = trades.Single(t => t.OrderId == order.Id);
            Assert.Equal((2100.5, 0.5, Side.Sell, "ETH-USDT"), (trade.Price, trade.Quantity, trade.Side, trade.Symbol?.Id));
            Assert.Equal(OrderStatus.PartiallyFilled, order.Status);

            fixture.Server.CancelAtExchange(order.Id);
            fixture.WaitFor(() => removed.Contains(order), "the cancel");
            Assert.Equal(OrderStatus.Cancelled, order.Status);

            var whole = Place(1);
            fixture.Server.Fill(whole.Id, 2100, 1);
            fixture.WaitFor(() => removed.Contains(whole), "the fill");
            Assert.Equal((OrderStatus.Filled, 1d), (whole.Status, whole.FilledQuantity));
        }
        finally
        {
            Core.Instance.TradeAdded -= onTrade;
            Core.Instance.OrderRemoved -= onRemoved;
        }
    }

    // Fault: a market order stayed open at the exchange until the caller filled it, and no fill was booked into the
    // balances; then it filled at the symbol's last trade, not against its book. A buy of 0.25 walks the fed asks from
    // the best (0.125 at 2000, the rest at 2004): both trades and the new balances come over the feed.
    [Fact]
    public void MarketOrderFills_TheTradeAndTheBalancesReachTheCore()
    {
        using var server = new KuCoinServer.KuCoinTestServer(KuCoinFixture.ApiKey, KuCoinFixture.Secret, KuCoinFixture.Passphrase);
        server.AddSymbol("ETH-USDT", "ETH", "USDT", 0.0001, 10000, 0.0000001, 0.01);
        server.AddTrade("ETH-USDT", DateTime.UtcNow, 1990, 1, "buy");
        server.Publish("/spotMarket/level2Depth5:ETH-USDT", "level2", new JsonObject
        {
            ["bids"] = new JsonArray(new JsonArray("1999", "1")),
            ["asks"] = new JsonArray(new JsonArray("2000", "0.125"), new JsonArray("2004", "1")),
            ["timestamp"] = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds()
        });
        server.SetAccount("USDT", "trade", 1000);
        var connection = BehindGuardKuCoinVendor.CreateConnection(server.HttpUrl, string.Empty, KuCoinFixture.ApiKey, KuCoinFixture.Secret, KuCoinFixture.Passphrase);
        var connected = connection.Connect();
        Assert.True(connected.Success, connected.Message);
        try
        {
            var account = Assert.IsType<CryptoAccount>(connection.BusinessObjects.Accounts.Single());
            fixture.WaitFor(() => server.IsSubscribed("/spotMarket/tradeOrders") && server.IsSubscribed("/account/balance"), "the private topics");

            var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
            {
                Symbol = connection.BusinessObjects.GetSymbol("ETH-USDT"), Account = account, Side = Side.Buy, OrderTypeId = OrderType.Market, Quantity = 0.25, TimeInForce = TimeInForce.GTC
            });

            Assert.Equal(TradingOperationResultStatus.Success, placed.Status);
            fixture.WaitFor(() => connection.BusinessObjects.Trades.Count(t => t.OrderId == placed.OrderId) == 2, "the trades");
            Assert.Equal(new[] { (Side.Buy, 2000d, 0.125), (Side.Buy, 2004d, 0.125) }, connection.BusinessObjects.Trades.Where(t => t.OrderId == placed.OrderId).Select(t => (t.Side, t.Price, t.Quantity)).OrderBy(t => t.Price));
            fixture.WaitFor(() => account.Balances.Any(b => b.AssetId == "USDT" && b.TotalBalance == 499.5) && account.Balances.Any(b => b.AssetId == "ETH" && b.TotalBalance == 0.25), "the balances after the fill");
            Assert.Null(Core.Instance.GetOrderById(placed.OrderId, connection.Id));
        }
        finally
        {
            connection.Disconnect();
        }
    }
}

[Collection(KuCoinCollection.Name)]
public sealed class PrivateAccountTests
{
    private readonly KuCoinFixture fixture;

    public PrivateAccountTests(KuCoinFixture fixture) => this.fixture = fixture;

    /// <summary>The account was a plain one, so the core dropped every balance the vendor gave; now a crypto account.</summary>
    [Fact]
    public void BalancesReachTheCoresAccount_AndFollowTheBalanceTopic()
    {
        var account = Assert.IsType<CryptoAccount>(fixture.Private.BusinessObjects.Accounts.Single());
        Assert.Equal(0.5, account.Balances.Single(b => b.AssetId == "BTC").TotalBalance);

        fixture.WaitFor(() => fixture.Server.IsSubscribed("/account/balance"), "the balance topic");
        fixture.Server.SetAccount("ETH", "trade", 2, 0.5);
        fixture.WaitFor(() => account.Balances.Any(b => b.AssetId == "ETH"), "the ETH balance");
        var eth = account.Balances.Single(b => b.AssetId == "ETH");
        Assert.Equal((2d, 1.5, 0.5), (eth.TotalBalance, eth.AvailableBalance, eth.ReservedBalance));
    }
}
