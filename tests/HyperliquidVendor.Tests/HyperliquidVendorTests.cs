using HyperliquidServer;
using TradingPlatform.BusinessLayer;

namespace HyperliquidVendor.Tests;

[Collection(HyperliquidCollection.Name)]
public sealed class HyperliquidVendorTests
{
    private readonly HyperliquidFixture fixture;

    public HyperliquidVendorTests(HyperliquidFixture fixture)
    {
        this.fixture = fixture;
    }

    [Fact]
    public void InfoMode_ConnectsAndListsPerpetualAndSpotSymbols()
    {
        Assert.Equal(ConnectionState.Connected, fixture.Connection.State);
        var symbols = fixture.Connection.BusinessObjects.Symbols;
        var btc = symbols.Single(s => s.Id == "BTC");
        Assert.Equal(SymbolType.Swap, btc.SymbolType);
        Assert.Equal((0.00001, 0.00001), (Math.Round(btc.MinLot, 10), Math.Round(btc.LotStep, 10)));
        var purr = symbols.Single(s => s.Id == "PURR/USDC");
        Assert.Equal(SymbolType.Crypto, purr.SymbolType);
        Assert.Equal("PURR/USDC", purr.Name);

        var found = Core.Instance.SearchSymbols(new SearchSymbolsRequestParameters { ConnectionId = fixture.Connection.Id, FilterName = "eth" });
        Assert.Equal(new[] { "ETH" }, found.Select(s => s.Id).ToArray());
    }

    [Fact]
    public void SubscribedSymbolReceivesQuotesBookAndTradesOverTheStream()
    {
        var eth = fixture.Connection.BusinessObjects.GetSymbol("ETH");
        Quote quote = null;
        Last last = null;
        DOMQuote dom = null;
        QuoteHandler onQuote = (_, q) => quote = q;
        LastHandler onLast = (_, l) => last = l;
        Level2Handler onLevel2 = (_, _, d) => dom ??= d;
        eth.NewQuote += onQuote;
        eth.NewLast += onLast;
        eth.NewLevel2 += onLevel2;
        try
        {
            HyperliquidFixture.WaitFor(() => fixture.Server.IsSubscribed("l2Book", "ETH") && fixture.Server.IsSubscribed("trades", "ETH"), "the subscriptions");
            var now = DateTime.UtcNow;
            fixture.Server.PublishBook("ETH", now, new[] { (1999.5, 3d, 2), (1999d, 5d, 1) }, new[] { (2000.5, 4d, 1) });
            fixture.Server.PublishTrade("ETH", 2000.25, 1.5, false, now);
            HyperliquidFixture.WaitFor(() => quote != null && last != null && dom != null, "the quote, the book and the trade");

            Assert.Equal((1999.5, 3d, 2000.5, 4d), (quote.Bid, quote.BidSize, quote.Ask, quote.AskSize));
            Assert.Equal((2000.25, 1.5, AggressorFlag.Sell), (last.Price, last.Size, last.AggressorFlag));
            Assert.Equal(new[] { 1999.5, 1999d }, dom.Bids.Select(b => b.Price).ToArray());
            Assert.Equal(2, dom.Bids[0].NumberOrders);
        }
        finally
        {
            eth.NewQuote -= onQuote;
            eth.NewLast -= onLast;
            eth.NewLevel2 -= onLevel2;
        }
    }

    [Fact]
    public void LoadsMinuteCandlesOfTheRequestedRange()
    {
        var btc = fixture.Connection.BusinessObjects.GetSymbol("BTC");
        var bars = btc.GetHistory(Period.MIN1, HyperliquidFixture.HistoryStart, HyperliquidFixture.HistoryStart.AddMinutes(5)).Cast<HistoryItemBar>().ToArray();

        Assert.Equal(2, bars.Length);
        Assert.Equal(HyperliquidFixture.HistoryStart, bars[0].TimeLeft);
        Assert.Equal((84000d, 84100d, 83900d, 84050d, 12.5), (bars[0].Open, bars[0].High, bars[0].Low, bars[0].Close, bars[0].Volume));
        Assert.Equal(84150d, bars[1].Close);
    }

    [Fact]
    public void TradingMode_ReadsTheAccount_PlacesAndCancelsASignedOrder()
    {
        var connection = BehindGuardHyperliquidVendor.CreateConnection(fixture.Server.RestUrl, fixture.Server.StreamUrl, HyperliquidFixture.Wallet, HyperliquidFixture.SecretKey);
        Assert.True(connection.Connect().Success);
        try
        {
            var account = connection.BusinessObjects.Accounts.Single();
            Assert.Equal((HyperliquidFixture.Wallet, 2500d), (account.Id, account.Balance));
            var position = Core.Instance.GetPositionById("ETH", connection.Id);
            Assert.Equal((Side.Sell, 1.5, 1990d), (position.Side, position.Quantity, position.OpenPrice));

            var btc = connection.BusinessObjects.GetSymbol("BTC");
            var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
            {
                Symbol = btc, Account = account, Side = Side.Buy, OrderTypeId = OrderType.Limit, Price = 80000, Quantity = 0.01, TimeInForce = TimeInForce.GTC
            });
            Assert.Equal(TradingOperationResultStatus.Success, placed.Status);
            Assert.Equal(1, fixture.Server.OrderCount);
            HyperliquidFixture.WaitFor(() => Core.Instance.GetOrderById(placed.OrderId, connection.Id) != null, "the order");
            var order = Core.Instance.GetOrderById(placed.OrderId, connection.Id);
            Assert.Equal((80000d, 0.01, Side.Buy), (order.Price, order.TotalQuantity, order.Side));

            var cancelled = Core.Instance.CancelOrder(new CancelOrderRequestParameters { Order = order });
            Assert.Equal(TradingOperationResultStatus.Success, cancelled.Status);
            Assert.Equal(0, fixture.Server.OrderCount);
            HyperliquidFixture.WaitFor(() => Core.Instance.GetOrderById(placed.OrderId, connection.Id) == null, "the order to leave");
        }
        finally
        {
            connection.Disconnect();
        }
    }

    [Fact]
    public void TradingMode_ActionSignedWithAnotherKeyIsRefusedByTheExchange()
    {
        var otherKey = "0x" + new string('1', 64);
        var connection = BehindGuardHyperliquidVendor.CreateConnection(fixture.Server.RestUrl, fixture.Server.StreamUrl, HyperliquidFixture.Wallet, otherKey);
        Assert.True(connection.Connect().Success);
        try
        {
            var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
            {
                Symbol = connection.BusinessObjects.GetSymbol("BTC"), Account = connection.BusinessObjects.Accounts.Single(), Side = Side.Sell,
                OrderTypeId = OrderType.Limit, Price = 90000, Quantity = 0.01, TimeInForce = TimeInForce.GTC
            });
            Assert.Equal(TradingOperationResultStatus.Failure, placed.Status);
            Assert.Contains("does not exist", placed.Message);
        }
        finally
        {
            connection.Disconnect();
        }
    }

    [Fact]
    public void TradingMode_OrderTheExchangeRejects_IsRefusedWithTheStatusError()
    {
        // Error path of the part's place-order reply converter: the first status holds the exchange's error, no order id.
        var connection = ConnectTrading();
        try
        {
            var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
            {
                Symbol = connection.BusinessObjects.GetSymbol("BTC"), Account = connection.BusinessObjects.Accounts.Single(), Side = Side.Buy,
                OrderTypeId = OrderType.Limit, Price = 80000, Quantity = 0.01, TimeInForce = TimeInForce.IOC
            });
            Assert.Equal(TradingOperationResultStatus.Failure, placed.Status);
            Assert.Contains("could not immediately match", placed.Message);
        }
        finally
        {
            connection.Disconnect();
        }
    }

    private Connection ConnectTrading(HyperliquidTestServer server = null)
    {
        server ??= fixture.Server;
        var connection = BehindGuardHyperliquidVendor.CreateConnection(server.RestUrl, server.StreamUrl, HyperliquidFixture.Wallet, HyperliquidFixture.SecretKey);
        var result = connection.Connect();
        Assert.True(result.Success, result.Message);
        var user = HyperliquidFixture.Wallet.ToLowerInvariant();
        HyperliquidFixture.WaitFor(() => server.IsSubscribed("orderUpdates", user) && server.IsSubscribed("userFills", user) && server.IsSubscribed("clearinghouseState", user), "the wallet's streams");
        return connection;
    }

    [Fact]
    public void TradingMode_OffersTheLimitOrderType_ItsReduceOnlyBoxReachesTheExchange()
    {
        // Job: the Trading connection's order type (Orders/PerpOrderTypes.cs PerpLimitOrder) with its Reduce Only checkbox.
        var connection = ConnectTrading();
        try
        {
            var btc = connection.BusinessObjects.GetSymbol("BTC");
            var limit = Assert.Single(connection.OrderTypes);
            Assert.Equal(OrderType.Limit, limit.Id);
            var request = new PlaceOrderRequestParameters
            {
                Symbol = btc, Account = connection.BusinessObjects.Accounts.Single(), Side = Side.Sell, OrderTypeId = limit.Id, Price = 95000, Quantity = 0.01, TimeInForce = TimeInForce.GTC
            };
            var settings = limit.GetOrderSettings(request, new FormatSettings());
            var reduceOnly = (SettingItemBoolean)settings.Single(s => s.Name == "Reduce Only");
            reduceOnly.Value = true;
            request.AdditionalParameters = new List<SettingItem> { reduceOnly };

            var placed = Core.Instance.PlaceOrder(request);
            Assert.Equal(TradingOperationResultStatus.Success, placed.Status);
            Assert.True(fixture.Server.IsReduceOnly(long.Parse(placed.OrderId)));
            Assert.Equal(TradingOperationResultStatus.Success, Core.Instance.CancelOrder(new CancelOrderRequestParameters { Order = WaitForOrder(placed.OrderId, connection) }).Status);
        }
        finally
        {
            connection.Disconnect();
        }
    }

    private static Order WaitForOrder(string id, Connection connection)
    {
        HyperliquidFixture.WaitFor(() => Core.Instance.GetOrderById(id, connection.Id) != null, "the order");
        return Core.Instance.GetOrderById(id, connection.Id);
    }

    [Fact]
    public void TradingMode_PendingOrderAtConnect_FollowsTheExchangesStatusUpdates()
    {
        // Job: the wallet's open orders at connect, then its order status stream (a part fill, then the fill that ends it).
        using var server = HyperliquidFixture.CreateServer();
        var oid = server.AddOrder("ETH", true, 1900, 2);
        var connection = ConnectTrading(server);
        try
        {
            var order = Core.Instance.GetOrderById(oid.ToString(), connection.Id);
            Assert.Equal((1900d, 2d, TimeInForce.GTC), (order.Price, order.TotalQuantity, order.TimeInForce));

            server.Fill(oid, 0.5, DateTime.UtcNow);
            HyperliquidFixture.WaitFor(() => Core.Instance.GetOrderById(oid.ToString(), connection.Id)?.FilledQuantity == 0.5, "the part fill");
            server.Fill(oid, 1.5, DateTime.UtcNow);
            HyperliquidFixture.WaitFor(() => Core.Instance.GetOrderById(oid.ToString(), connection.Id) == null, "the filled order to leave");
        }
        finally
        {
            connection.Disconnect();
        }
    }

    [Fact]
    public void TradingMode_FillsArriveLiveAndInTheTradeHistory_TheSubscribeSnapshotIsNotNew()
    {
        // Job: the wallet's fills (userFills stream and the fills of a period); fault caught: the snapshot of past fills
        // sent on subscribing raised as new trades.
        var day = new DateTime(2025, 3, 5, 12, 0, 0, DateTimeKind.Utc);
        using var server = HyperliquidFixture.CreateServer();
        var past = server.AddOrder("BTC", false, 85000, 0.03);
        server.Fill(past, 0.03, day);
        var added = new List<Trade>();
        Action<Trade> onTrade = t => { lock (added) added.Add(t); };
        Core.Instance.TradeAdded += onTrade;
        var connection = ConnectTrading(server);
        try
        {
            var live = server.AddOrder("BTC", true, 84000, 0.02);
            server.Fill(live, 0.02, day.AddHours(1));
            HyperliquidFixture.WaitFor(() => { lock (added) return added.Any(t => t.ConnectionId == connection.Id); }, "the live fill");
            lock (added)
                Assert.Equal(new[] { live.ToString() }, added.Where(t => t.ConnectionId == connection.Id).Select(t => t.OrderId).ToArray());

            var history = Core.Instance.GetTrades(new TradesHistoryRequestParameters { From = day.AddMinutes(-1), To = day.AddHours(2) }, connection.Id).OrderBy(t => t.DateTime).ToArray();
            Assert.Equal(new[] { past.ToString(), live.ToString() }, history.Select(t => t.OrderId).ToArray());
            var sold = history[0];
            Assert.Equal(("BTC", Side.Sell, 85000d, 0.03, day), (sold.Symbol.Id, sold.Side, sold.Price, sold.Quantity, sold.DateTime));
            Assert.Equal(("USDC", -0.8925), (sold.Fee.AssetID, sold.Fee.Value));
        }
        finally
        {
            Core.Instance.TradeAdded -= onTrade;
            connection.Disconnect();
        }
    }

    [Fact]
    public void TradingMode_FillsChangeTheAccountValueAndPositionsWithoutAReconnect()
    {
        // Job: the wallet's account stream (clearinghouseState); fault caught: after a fill the account value and the
        // positions stayed as read at connect. A BTC buy opens a long; an ETH buy of 1.5 at 1900 closes the short of 1.5 at
        // 1990 (PnL 135); the fees (0.035%) are 0.294 and 0.9975.
        using var server = HyperliquidFixture.CreateServer();
        var btc = server.AddOrder("BTC", true, 84000, 0.01);
        var eth = server.AddOrder("ETH", true, 1900, 1.5);
        var connection = ConnectTrading(server);
        try
        {
            Assert.Equal(2500d, connection.BusinessObjects.Accounts.Single().Balance);
            Assert.NotNull(Core.Instance.GetPositionById("ETH", connection.Id));

            server.Fill(btc, 0.01, DateTime.UtcNow);
            server.Fill(eth, 1.5, DateTime.UtcNow);
            HyperliquidFixture.WaitFor(() => Core.Instance.GetPositionById("ETH", connection.Id) == null && Core.Instance.GetPositionById("BTC", connection.Id) != null
                && Math.Abs(connection.BusinessObjects.Accounts.Single().Balance - 2633.7085) < 1e-6, "the account and positions after the fills");
            var position = Core.Instance.GetPositionById("BTC", connection.Id);
            Assert.Equal((Side.Buy, 0.01, 84000d), (position.Side, position.Quantity, position.OpenPrice));
        }
        finally
        {
            connection.Disconnect();
        }
    }

    [Fact]
    public void TradingMode_BuysCrossingTheBookFillAtOnce_TheAccountAndPositionFollow()
    {
        // Job: an IOC and a GTC limit buy at 25.2 against a book offering 6 at 25.2 both fill at once (fees 0.035%: 0.00882
        // and 0.01764); fault caught: the exchange refused every IOC and rested every other order.
        using var server = HyperliquidFixture.CreateServer();
        server.AddPerpetual("HYPE", 2, 5, 25.2);
        var trades = new List<Trade>();
        Action<Trade> onTrade = t => { lock (trades) trades.Add(t); };
        Core.Instance.TradeAdded += onTrade;
        var connection = ConnectTrading(server);
        try
        {
            server.PublishBook("HYPE", DateTime.UtcNow, new[] { (25.1, 10d, 1) }, new[] { (25.2, 6d, 2), (25.3, 20d, 3) });
            foreach (var (quantity, tif) in new[] { (1d, TimeInForce.IOC), (2d, TimeInForce.GTC) })
            {
                var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
                {
                    Symbol = connection.BusinessObjects.GetSymbol("HYPE"), Account = connection.BusinessObjects.Accounts.Single(), Side = Side.Buy,
                    OrderTypeId = OrderType.Limit, Price = 25.2, Quantity = quantity, TimeInForce = tif
                });
                Assert.True(placed.Status == TradingOperationResultStatus.Success, placed.Message);
            }
            HyperliquidFixture.WaitFor(() => Core.Instance.GetPositionById("HYPE", connection.Id)?.Quantity == 3
                && Math.Abs(connection.BusinessObjects.Accounts.Single().Balance - 2499.97354) < 1e-6, "the account and position after the fills");
            HyperliquidFixture.WaitFor(() => { lock (trades) return trades.Count(t => t.ConnectionId == connection.Id) == 2; }, "the two fills");
            lock (trades)
                Assert.All(trades.Where(t => t.ConnectionId == connection.Id), t => Assert.Equal(("HYPE", Side.Buy, 25.2), (t.Symbol.Id, t.Side, t.Price)));
            Assert.Equal((Side.Buy, 25.2), (Core.Instance.GetPositionById("HYPE", connection.Id).Side, Core.Instance.GetPositionById("HYPE", connection.Id).OpenPrice));
            Assert.Equal(0, server.OrderCount);
        }
        finally
        {
            Core.Instance.TradeAdded -= onTrade;
            connection.Disconnect();
        }
    }

    [Fact]
    public void TradingMode_ListsTheWalletsSpotBalances()
    {
        // Job: the spot balances of the wallet (the part held by orders reserved) on its crypto account.
        fixture.Server.AddSpotBalance("PURR", 1, 100, 40);
        var connection = ConnectTrading();
        try
        {
            var account = Assert.IsType<CryptoAccount>(connection.BusinessObjects.Accounts.Single());
            var purr = account.Balances.Single(b => b.AssetId == "PURR");
            Assert.Equal((100d, 60d, 40d), (purr.TotalBalance, purr.AvailableBalance, purr.ReservedBalance));
        }
        finally
        {
            connection.Disconnect();
        }
    }

    [Fact]
    public void TradingMode_TradeHistoryTheExchangeDoesNotAnswer_IsRefusedWithItsError()
    {
        // Error path: the fills request fails (the exchange is gone): no trades, and the error reaches the platform.
        var server = new HyperliquidTestServer(HyperliquidFixture.Wallet, 10);
        var connection = ConnectTrading(server);
        var tickets = new List<DealTicket>();
        Action<DealTicket> onTicket = t => { lock (tickets) tickets.Add(t); };
        Core.Instance.DealTicketReceived += onTicket;
        try
        {
            server.Dispose();
            var trades = Core.Instance.GetTrades(new TradesHistoryRequestParameters { From = DateTime.UtcNow.AddDays(-1), To = DateTime.UtcNow }, connection.Id);
            Assert.Empty(trades);
            HyperliquidFixture.WaitFor(() => { lock (tickets) return tickets.Any(t => t.ConnectionId == connection.Id); }, "the refusal");
        }
        finally
        {
            Core.Instance.DealTicketReceived -= onTicket;
            connection.Disconnect();
        }
    }
}
