using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace ElraZo.Tests;

[Collection(ElraZoCollection.Name)]
public sealed class ElraZoVendorTests
{
    private readonly ElraZoFixture fixture;

    public ElraZoVendorTests(ElraZoFixture fixture)
    {
        this.fixture = fixture;
    }

    [Fact]
    public void Connects_LooksUpSymbolsAndListsTheAccount_WrongTokenRefused()
    {
        var aapl = fixture.Symbol("AAPL");
        Assert.Equal(("AAPL", "Apple Inc"), (aapl.Name, aapl.Description));
        Assert.Null(fixture.Symbol("NOPE"));

        var account = fixture.Connection.BusinessObjects.GetAccount(ElraZoFixture.AccountId);
        // the balance follows the server's cash (polled every five seconds)
        ElraZoFixture.WaitFor(() => account.Balance == fixture.Server.Cash(ElraZoFixture.AccountId), "the balance");

        var refused = fixture.CreateConnection("wrong-token", ElraZo.CONNECTION_DEMO).Connect();
        Assert.False(refused.Success);
        Assert.Contains("Invalid Access Token", refused.Message);
    }

    [Fact]
    public void SubscribedSymbolsReceivePolledQuotes()
    {
        // two symbols go in one request (their list once went out encoded twice, so neither was found)
        fixture.Server.SetQuote("AAPL", 170.00, 200, 170.30, 300, ElraZoFixture.HistoryStart.AddDays(1));
        var aapl = fixture.Symbol("AAPL");
        var msft = fixture.Symbol("MSFT");
        var quotes = new List<(Symbol Symbol, Quote Quote)>();
        QuoteHandler onQuote = (s, q) => { lock (quotes) quotes.Add((s, q)); };
        aapl.NewQuote += onQuote;
        msft.NewQuote += onQuote;
        try
        {
            ElraZoFixture.WaitFor(() => { lock (quotes) return quotes.Any(q => q.Symbol == aapl) && quotes.Any(q => q.Symbol == msft); }, "both quotes");
            var q = quotes.First(x => x.Symbol == aapl).Quote;
            Assert.Equal((170.00, 200d, 170.30, 300d), (q.Bid, q.BidSize, q.Ask, q.AskSize));
        }
        finally
        {
            aapl.NewQuote -= onQuote;
            msft.NewQuote -= onQuote;
        }
    }

    [Fact]
    public void LoadsMinuteAndDailyBars()
    {
        var aapl = fixture.Symbol("AAPL");
        var from = ElraZoFixture.HistoryStart;

        var bars = aapl.GetHistory(Period.MIN1, from, from.AddMinutes(3)).Cast<HistoryItemBar>().ToArray();
        Assert.Equal(2, bars.Length);
        Assert.Equal((from, 170.10, 170.50, 170.10, 170.50, 150d), (bars[0].TimeLeft, bars[0].Open, bars[0].High, bars[0].Low, bars[0].Close, bars[0].Volume));

        var days = aapl.GetHistory(Period.DAY1, from.Date, from.Date.AddDays(2)).Cast<HistoryItemBar>().ToArray();
        Assert.Equal(new[] { from.Date, from.Date.AddDays(1) }, days.Select(d => d.TimeLeft).ToArray());
        Assert.Equal((170.10, 169.90, 180d), (days[0].Open, days[0].Close, days[0].Volume));
    }

    [Fact]
    public void PlacesTaggedLimitOrder_CancelsTheOpenOrder()
    {
        var msft = fixture.Symbol("MSFT");
        var account = fixture.Connection.BusinessObjects.GetAccount(ElraZoFixture.AccountId);
        var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
        {
            Symbol = msft, Account = account, Side = Side.Buy, OrderTypeId = OrderType.Limit, Price = 380, Quantity = 1,
            TimeInForce = TimeInForce.GoodForDay, Comment = "note-1"
        });
        Assert.Equal(TradingOperationResultStatus.Success, placed.Status);
        Assert.Equal("open", fixture.Server.OrderStatus(int.Parse(placed.OrderId)));
        var sent = fixture.Server.LastOrderRequest;
        Assert.Equal(("equity", "buy", "limit", "380", "note-1", false), (sent["class"], sent["side"], sent["type"], sent["price"], sent["tag"], sent.ContainsKey("option_symbol")));

        var order = Core.Instance.GetOrderById(fixture.OpenOrderId.ToString(), fixture.Connection.Id);
        Assert.Equal((390d, 2d, Side.Buy), (order.Price, order.TotalQuantity, order.Side));
        var cancelled = Core.Instance.CancelOrder(new CancelOrderRequestParameters { Order = order });
        Assert.Equal(TradingOperationResultStatus.Success, cancelled.Status);
        Assert.Equal("canceled", fixture.Server.OrderStatus(fixture.OpenOrderId));

        var again = Core.Instance.CancelOrder(new CancelOrderRequestParameters { Order = order });
        Assert.Equal(TradingOperationResultStatus.Failure, again.Status);
        Assert.Contains("cannot be canceled", again.Message);
    }

    [Fact]
    public void OffersTheOrderTypesItSends_AStopLimitOrderReachesTheBrokerage()
    {
        // Job: the connection's order types are the four PlaceOrder maps (GetAllowedOrderTypes), placed by their ids.
        var msft = fixture.Symbol("MSFT");
        var types = msft.GetAlowedOrderTypes();
        Assert.Equal(new[] { OrderType.Market, OrderType.Limit, OrderType.Stop, OrderType.StopLimit }, types.Select(t => t.Id));
        var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
        {
            Symbol = msft, Account = fixture.Connection.BusinessObjects.GetAccount(ElraZoFixture.AccountId), Side = Side.Buy, OrderTypeId = types[3].Id,
            Price = 386, TriggerPrice = 385, Quantity = 1, TimeInForce = types[3].AllowedTifs[1]
        });
        Assert.Equal(TradingOperationResultStatus.Success, placed.Status);
        var sent = fixture.Server.LastOrderRequest;
        Assert.Equal(("stop_limit", "386", "385", "gtc"), (sent["type"], sent["price"], sent["stop"], sent["duration"]));
    }

    [Fact]
    public void SellingMoreThanHeldIsRefused_SellingTheHoldingClosesIt()
    {
        // the position loaded at connect (position ids are the server's)
        var position = Core.Instance.GetPositionById("1", fixture.Connection.Id);
        Assert.Equal((10d, Side.Buy), (position.Quantity, position.Side));

        var aapl = fixture.Symbol("AAPL");
        var account = fixture.Connection.BusinessObjects.GetAccount(ElraZoFixture.AccountId);
        var tooMany = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
        {
            Symbol = aapl, Account = account, Side = Side.Sell, OrderTypeId = OrderType.Market, Quantity = 20, TimeInForce = TimeInForce.GoodForDay
        });
        Assert.Equal(TradingOperationResultStatus.Failure, tooMany.Status);

        var closing = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
        {
            Symbol = aapl, Account = account, Side = Side.Sell, OrderTypeId = OrderType.Market, Quantity = 10, TimeInForce = TimeInForce.GoodForDay
        });
        Assert.Equal(TradingOperationResultStatus.Success, closing.Status);
        Assert.Equal("sell", fixture.Server.LastOrderRequest["side"]);
        Assert.False(fixture.Server.HasPosition(ElraZoFixture.AccountId, "AAPL"));
    }

    [Fact]
    public void SellingAHoldingBoughtElsewhere_ClosesIt()
    {
        // bought outside the platform, after the positions were read at connect
        fixture.Server.SubmitOrder(ElraZoFixture.AccountId, new() { ["class"] = "equity", ["symbol"] = "MSFT", ["side"] = "buy", ["quantity"] = "3", ["type"] = "market", ["duration"] = "day" });
        var closing = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
        {
            Symbol = fixture.Symbol("MSFT"), Account = fixture.Connection.BusinessObjects.GetAccount(ElraZoFixture.AccountId), Side = Side.Sell,
            OrderTypeId = OrderType.Market, Quantity = 3, TimeInForce = TimeInForce.GoodForDay
        });
        Assert.Equal(TradingOperationResultStatus.Success, closing.Status);
        Assert.Equal("sell", fixture.Server.LastOrderRequest["side"]);
        Assert.False(fixture.Server.HasPosition(ElraZoFixture.AccountId, "MSFT"));
    }

    [Fact]
    public void MarketOrderFillsAtTheQuote()
    {
        // the brokerage quotes MSFT 399.50/400.50 (its last trade 400): a buy takes the ask, a sell (closing it) the bid
        foreach (var side in new[] { Side.Buy, Side.Sell })
            Assert.Equal(TradingOperationResultStatus.Success, Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
            {
                Symbol = fixture.Symbol("MSFT"), Account = fixture.Connection.BusinessObjects.GetAccount(ElraZoFixture.AccountId), Side = side,
                OrderTypeId = OrderType.Market, Quantity = 4, TimeInForce = TimeInForce.GoodForDay
            }).Status);

        var trades = fixture.Connection.GetTrades(new TradesHistoryRequestParameters { From = DateTime.UtcNow.AddDays(-1), To = DateTime.UtcNow.AddDays(1) });
        Assert.Equal(new[] { 400.50, 399.50 }, trades.Where(t => t.Symbol?.Name == "MSFT" && Math.Abs(t.Quantity) == 4).OrderBy(t => t.Side).Select(t => t.Price));
    }

    [Fact]
    public void LimitOrderRevisedToCrossTheQuoteFills()
    {
        var msft = fixture.Symbol("MSFT");
        var account = fixture.Connection.BusinessObjects.GetAccount(ElraZoFixture.AccountId);
        var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters { Symbol = msft, Account = account, Side = Side.Buy, OrderTypeId = OrderType.Limit, Price = 380, Quantity = 1, TimeInForce = TimeInForce.GoodForDay });

        var revised = Core.Instance.ModifyOrder(new ModifyOrderRequestParameters
        {
            OrderId = placed.OrderId, Symbol = msft, Account = account, Side = Side.Buy, OrderTypeId = OrderType.Limit, Price = 401, Quantity = 1, TimeInForce = TimeInForce.GoodForDay
        });

        Assert.Equal(TradingOperationResultStatus.Success, revised.Status);
        Assert.Equal("filled", fixture.Server.OrderStatus(int.Parse(placed.OrderId)));
        // the bought share sold back, as the other tests expect no MSFT held
        Core.Instance.PlaceOrder(new PlaceOrderRequestParameters { Symbol = msft, Account = account, Side = Side.Sell, OrderTypeId = OrderType.Market, Quantity = 1, TimeInForce = TimeInForce.GoodForDay });
        Assert.False(fixture.Server.HasPosition(ElraZoFixture.AccountId, "MSFT"));
    }

    [Fact]
    public void ListsOptionSeriesAndStrikesWithoutZeroStrikes()
    {
        var vendor = new ElraZo();
        Assert.True(vendor.Connect(new ConnectRequestParameters
        {
            ConnectionSettings = new List<SettingItem>
            {
                new SettingItemPassword(ElraZo.API_TOKEN, new PasswordHolder(ElraZoFixture.Token)),
                new SettingItemString(ElraZo.SERVER_URL, fixture.Server.HttpUrl)
            }
        }).Success);
        try
        {
            var serie = Assert.Single(vendor.GetOptionSeries(new GetOptionSeriesRequestParameters { UnderlierId = "AAPL" }));
            Assert.Equal(new DateTime(2026, 1, 16), serie.ExpirationDate);

            var strikes = vendor.GetStrikes(new GetStrikesRequestParameters { UnderlierId = "AAPL", ExpirationDate = serie.ExpirationDate });
            Assert.Equal(new[] { "AAPL260116C00150000", "AAPL260116P00150000" }, strikes.Select(s => s.Id).ToArray());
            Assert.All(strikes, s => Assert.Equal((150d, SymbolType.Options), (s.StrikePrice, s.SymbolType)));
        }
        finally
        {
            vendor.Disconnect();
        }
    }

    [Fact]
    public void TradesComeFromTheAccountHistoryPages()
    {
        // the page size and page number once went in each other's place, so no page held the trades
        var trades = fixture.Connection.GetTrades(new TradesHistoryRequestParameters
        {
            From = DateTime.UtcNow.AddDays(-1), To = DateTime.UtcNow.AddDays(1)
        });
        var buy = trades.First(t => t.Symbol?.Name == "AAPL");
        Assert.Equal((170.30, 10d), (buy.Price, buy.Quantity));
    }

    [Fact]
    public void OrdersHistoryListsTheFilledOrdersNotTheCancelled()
    {
        // the order history job (it once stood under #if, filling another generation's order model)
        var reply = fixture.Server.SubmitOrder(ElraZoFixture.AccountId, new() { ["class"] = "equity", ["symbol"] = "MSFT", ["side"] = "buy", ["quantity"] = "1", ["type"] = "limit", ["duration"] = "day", ["price"] = "300" });
        var cancelled = (int)System.Text.Json.Nodes.JsonNode.Parse(reply)!["order"]!["id"]!;
        fixture.Server.CancelOrder(ElraZoFixture.AccountId, cancelled);

        var history = fixture.Connection.GetOrdersHistory(new OrdersHistoryRequestParameters { From = DateTime.UtcNow.AddHours(-1), To = DateTime.UtcNow.AddHours(1) });
        Assert.Contains(history, h => h.Side == Side.Buy && h.FilledQuantity == 10 && h.Status == OrderStatus.Filled);
        Assert.DoesNotContain(history, h => h.Id == cancelled.ToString());
        Assert.Empty(fixture.Connection.GetOrdersHistory(new OrdersHistoryRequestParameters { From = DateTime.UtcNow.AddHours(1), To = DateTime.UtcNow.AddHours(2) }));
    }

    [Fact]
    public void LiveConnectionSendsTheSubscriptionOnTheMarketStream()
    {
        // WebSocket4Net now and then never opens a loopback socket: a live connection whose subscription has not
        // come in 30 s is made again.
        bool Subscribed() { lock (fixture.Server.StreamRequests) return fixture.Server.StreamRequests.Any(r => r.Contains("AAPL")); }
        for (var attempt = 0; ; attempt++)
        {
            var live = fixture.CreateConnection(ElraZoFixture.Token, ElraZo.CONNECTION_REAL);
            Assert.True(live.Connect().Success);
            var aapl = live.GetSymbol(new GetSymbolRequestParameters { SymbolId = "AAPL" });
            QuoteHandler onQuote = (_, _) => { };
            aapl.NewQuote += onQuote;
            if (attempt < 2 && !SpinWait.SpinUntil(Subscribed, TimeSpan.FromSeconds(30)))
            {
                aapl.NewQuote -= onQuote;
                live.Disconnect();
                continue;
            }
            try
            {
                ElraZoFixture.WaitFor(Subscribed, "the subscription");
                var request = System.Text.Json.Nodes.JsonNode.Parse(fixture.Server.StreamRequests.Last(r => r.Contains("AAPL")))!;
                Assert.Equal(fixture.Server.StreamSessions.Last(), (string)request["sessionid"]);
                Assert.Equal(new[] { a.r.낒낿(), a.r.낒낒() }, request["filter"]!.AsArray().Select(f => (string)f).ToArray());
                aapl.NewQuote -= onQuote;
            }
            finally
            {
                live.Disconnect();
            }
            return;
        }
    }
}
