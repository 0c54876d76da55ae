using QuaroTroServer;
using TradingPlatform.BusinessLayer;

namespace QuaroTroVendor.Tests;

/// <summary>One local exchange (a BTC-USD perpetual, a 1000 USD profile) and one core connection to it through the vendor
/// behind QuaroTro's guard; the tests share them, one at a time.</summary>
public sealed class QuaroTroTradingFixture : IDisposable
{
    public QuavaBexTestServer Server { get; } = new("public-jwt", "key", "00ff", "private-jwt");
    public Connection Connection { get; }

    public QuaroTroTradingFixture()
    {
        Server.AddMarket("BTC-USD", "BTC", "USD", "perpetual", 0.001, 0.5);
        Server.SetLeverage("BTC-USD", 5);
        Core.Instance.Initialize();
        // tried again where the WebSocket library's open hung (see QuaroTroVendorTests.Connected)
        for (var attempt = 1; ; attempt++)
        {
            Connection = BehindGuardQuaroTro.CreateConnection(Server.RestUrl, Server.StreamUrl, "key", "00ff", "public-jwt", "private-jwt");
            var result = Connection.Connect();
            if (result.Success)
                break;
            Core.Instance.Connections.RemoveConnection(Connection);
            Assert.True(attempt < 3 && result.Message == QuaroTroVendorTests.OpenHung, result.Message);
        }
        ConnectedUsdBalance = UsdBalance;
    }

    public double ConnectedUsdBalance { get; }

    public Account Account => Connection.BusinessObjects.GetAccount(QuavaBexTestServer.ProfileId.ToString());

    public double UsdBalance
    {
        get
        {
            var balances = ((CryptoAccount)Account).Balances;
            lock (balances)
                return balances.Single(b => b.AssetId == "USD").TotalBalance;
        }
    }

    public static void WaitFor(Func<bool> condition, string what) => Assert.True(SpinWait.SpinUntil(condition, TimeSpan.FromSeconds(60)), "Timed out waiting for " + what);

    public TradingOperationResult PlaceLimit(Side side, double price, double quantity, IList<SettingItem> form = null) => Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
    {
        Symbol = Connection.BusinessObjects.GetSymbol("BTC-USD"), Account = Account, Side = side, OrderTypeId = OrderType.Limit, Price = price, Quantity = quantity, TimeInForce = TimeInForce.GTC,
        AdditionalParameters = form ?? new List<SettingItem>()
    });

    public void Dispose()
    {
        Connection.Disconnect();
        Server.Dispose();
    }
}

[CollectionDefinition(Name)]
public sealed class QuaroTroTradingCollection : ICollectionFixture<QuaroTroTradingFixture>
{
    public const string Name = "QuaroTro trading";
}

[Collection(QuaroTroTradingCollection.Name)]
public sealed class QuaroTroTradingTests(QuaroTroTradingFixture fixture)
{
    private Order WaitForOrder(string id)
    {
        QuaroTroTradingFixture.WaitFor(() => Core.Instance.GetOrderById(id, fixture.Connection.Id) != null, "the order from the private stream");
        return Core.Instance.GetOrderById(id, fixture.Connection.Id);
    }

    // accounts and balances: the profile arrives as the account with its USD balance
    [Fact]
    public void Connect_ProfileArrivesAsAccountWithBalance()
    {
        Assert.Equal((1000d, 1000d), (fixture.Account.Balance, fixture.ConnectedUsdBalance));
    }

    // place, listed via the private stream, fill becomes a trade and a position, closing it flattens and the gain reaches the balance
    [Fact]
    public void LimitOrder_ListedThenFilled_ClosePositionFlattensAndBooksTheGain()
    {
        var placed = fixture.PlaceLimit(Side.Buy, 100, 0.5);
        Assert.Equal(TradingOperationResultStatus.Success, placed.Status);
        var order = WaitForOrder(placed.OrderId);
        Assert.Equal((100d, 0.5, Side.Buy), (order.Price, order.TotalQuantity, order.Side));

        var before = fixture.Server.Balance;
        Assert.True(fixture.Server.Fill(placed.OrderId, 100));
        QuaroTroTradingFixture.WaitFor(() => Core.Instance.GetOrderById(placed.OrderId, fixture.Connection.Id) == null
            && fixture.Connection.BusinessObjects.Trades.Any(t => t.OrderId == placed.OrderId)
            && Core.Instance.GetPositionById("p-BTC-USD", fixture.Connection.Id) != null, "the fill, its trade and the position");
        var position = Core.Instance.GetPositionById("p-BTC-USD", fixture.Connection.Id);
        Assert.Equal((Side.Buy, 0.5, 100d), (position.Side, position.Quantity, position.OpenPrice));

        fixture.Server.SetLastPrice("BTC-USD", 110);
        var closed = Core.Instance.ClosePosition(new ClosePositionRequestParameters { Position = position, CloseQuantity = position.Quantity });
        Assert.Equal(TradingOperationResultStatus.Success, closed.Status);
        QuaroTroTradingFixture.WaitFor(() => Core.Instance.GetPositionById("p-BTC-USD", fixture.Connection.Id) == null, "the position to close");
        Assert.Equal(before + 5, fixture.Server.Balance);
        QuaroTroTradingFixture.WaitFor(() => fixture.UsdBalance == before + 5, "the balance from the private stream");
    }

    // close position's market order takes the published book's bids from the best level on (0.2 at 105, 0.3 at 104), not the
    // last price (110); opened at that average, it leaves the balance as it was; an empty book then leaves the other tests the last price
    [Fact]
    public void ClosePosition_TakesThePublishedBook()
    {
        var placed = fixture.PlaceLimit(Side.Buy, 104.4, 0.5);
        WaitForOrder(placed.OrderId);
        Assert.True(fixture.Server.Fill(placed.OrderId, 104.4));
        QuaroTroTradingFixture.WaitFor(() => Core.Instance.GetPositionById("p-BTC-USD", fixture.Connection.Id) != null, "the position");
        fixture.Server.SetLastPrice("BTC-USD", 110);
        fixture.Server.Publish("{넁}:BTC-USD", System.Text.Json.Nodes.JsonNode.Parse("{\"data\":{\"timestamp\":1,\"sequence\":1,\"bids\":[[105,0.2],[104,1]],\"asks\":[[106,1]]}}"));
        try
        {
            var closed = Core.Instance.ClosePosition(new ClosePositionRequestParameters { Position = Core.Instance.GetPositionById("p-BTC-USD", fixture.Connection.Id), CloseQuantity = 0.5 });
            Assert.Equal(TradingOperationResultStatus.Success, closed.Status);
            QuaroTroTradingFixture.WaitFor(() => Core.Instance.GetPositionById("p-BTC-USD", fixture.Connection.Id) == null, "the position to close");
            QuaroTroTradingFixture.WaitFor(() => fixture.Connection.BusinessObjects.Trades.Any(t => t.Side == Side.Sell && Math.Abs(t.Price - 104.4) < 1e-9), "the closing fill at 104.4");
        }
        finally
        {
            fixture.Server.Publish("{넁}:BTC-USD", System.Text.Json.Nodes.JsonNode.Parse("{\"data\":{\"timestamp\":2,\"sequence\":2,\"bids\":[],\"asks\":[]}}"));
        }
    }

    // a limit buy above the published book's best ask fills at once against it, at the ask (it rested); closed at that price
    [Fact]
    public void LimitOrder_CrossingThePublishedBook_FillsAtOnce()
    {
        fixture.Server.Publish("{넁}:BTC-USD", System.Text.Json.Nodes.JsonNode.Parse("{\"data\":{\"timestamp\":1,\"sequence\":1,\"bids\":[[99,1]],\"asks\":[[101,1]]}}"));
        var placed = fixture.PlaceLimit(Side.Buy, 105, 0.5);
        try
        {
            Assert.Equal(TradingOperationResultStatus.Success, placed.Status);
            QuaroTroTradingFixture.WaitFor(() => fixture.Connection.BusinessObjects.Trades.Any(t => t.OrderId == placed.OrderId), "the fill");
            Assert.Equal(101, fixture.Connection.BusinessObjects.Trades.Single(t => t.OrderId == placed.OrderId).Price);
            fixture.Server.Publish("{넁}:BTC-USD", System.Text.Json.Nodes.JsonNode.Parse("{\"data\":{\"timestamp\":2,\"sequence\":2,\"bids\":[[101,1]],\"asks\":[]}}"));
        }
        finally
        {
            if (Core.Instance.GetOrderById(placed.OrderId, fixture.Connection.Id) is { } resting)
                Core.Instance.CancelOrder(new CancelOrderRequestParameters { Order = resting });
            if (Core.Instance.GetPositionById("p-BTC-USD", fixture.Connection.Id) is { } position)
                Core.Instance.ClosePosition(new ClosePositionRequestParameters { Position = position, CloseQuantity = position.Quantity });
            fixture.Server.Publish("{넁}:BTC-USD", System.Text.Json.Nodes.JsonNode.Parse("{\"data\":{\"timestamp\":3,\"sequence\":3,\"bids\":[],\"asks\":[]}}"));
            QuaroTroTradingFixture.WaitFor(() => Core.Instance.GetPositionById("p-BTC-USD", fixture.Connection.Id) == null, "no position");
        }
    }

    // cancel: the exchange's cancel arrives via the private stream and the order leaves
    [Fact]
    public void LimitOrder_Cancelled_Leaves()
    {
        var placed = fixture.PlaceLimit(Side.Sell, 150, 0.01);
        var order = WaitForOrder(placed.OrderId);
        var cancelled = Core.Instance.CancelOrder(new CancelOrderRequestParameters { Order = order });
        Assert.Equal(TradingOperationResultStatus.Success, cancelled.Status);
        QuaroTroTradingFixture.WaitFor(() => Core.Instance.GetOrderById(placed.OrderId, fixture.Connection.Id) == null, "the order to leave");
    }

    // amend: the new price goes to the exchange and the order comes back with it via the private stream
    [Fact]
    public void LimitOrder_Modified_ComesBackWithTheNewPrice()
    {
        var placed = fixture.PlaceLimit(Side.Buy, 80, 0.02);
        var modified = Core.Instance.ModifyOrder(new ModifyOrderRequestParameters(WaitForOrder(placed.OrderId)) { Price = 85 });
        Assert.Equal(TradingOperationResultStatus.Success, modified.Status);
        QuaroTroTradingFixture.WaitFor(() => Core.Instance.GetOrderById(placed.OrderId, fixture.Connection.Id)?.Price == 85, "the amended order");
    }

    // trades and orders history: a filled order's fill and the order are read back from the exchange
    [Fact]
    public void History_ListsTheFillAndTheFilledOrder()
    {
        var from = DateTime.UtcNow.AddMinutes(-1);
        var placed = fixture.PlaceLimit(Side.Sell, 120, 0.03);
        WaitForOrder(placed.OrderId);
        Assert.True(fixture.Server.Fill(placed.OrderId, 120));
        var to = DateTime.UtcNow.AddMinutes(1);
        var trade = Assert.Single(fixture.Connection.GetTrades(new TradesHistoryRequestParameters { From = from, To = to, CancellationToken = CancellationToken.None }), t => t.OrderId == placed.OrderId);
        Assert.Equal((120d, 0.03, Side.Sell), (trade.Price, trade.Quantity, trade.Side));
        Assert.Contains(fixture.Connection.GetOrdersHistory(new OrdersHistoryRequestParameters { From = from, To = to, CancellationToken = CancellationToken.None }), o => o.Id == placed.OrderId);
        Assert.True(fixture.Server.Fill(fixture.PlaceLimit(Side.Buy, 120, 0.03).OrderId, 120));
    }

    // cancel all: the account's cancel-all request cancels every resting order, each leaving via the private stream
    [Fact]
    public void CancelAllOnAccount_EveryOrderLeaves()
    {
        var ids = new[] { fixture.PlaceLimit(Side.Buy, 70, 0.01).OrderId, fixture.PlaceLimit(Side.Sell, 170, 0.01).OrderId };
        foreach (var id in ids)
            WaitForOrder(id);
        Core.Instance.SendCustomRequest(fixture.Connection.Id, new CancelAllOpenOrdersRequests.CancelAllOpenOrdersOnAccountRequest { AccountId = fixture.Account.Id });
        QuaroTroTradingFixture.WaitFor(() => ids.All(id => Core.Instance.GetOrderById(id, fixture.Connection.Id) == null), "the orders to leave");
    }

    // balance reports: the deposit report lists the exchange's deposits of the chosen period, nothing else
    [Fact]
    public void DepositReport_ListsTheDepositsOfThePeriod()
    {
        var t0 = new DateTime(2026, 3, 1, 0, 0, 0, DateTimeKind.Utc);
        fixture.Server.AddOperation("deposit", 250, t0.AddHours(1));
        fixture.Server.AddOperation("deposit", 40, t0.AddDays(-1));
        fixture.Server.AddOperation("withdraw", -10, t0.AddHours(2));
        var type = fixture.Connection.BusinessObjects.ReportTypes.Single(r => r.Id == 10);
        type.Settings[0].Value = t0;
        type.Settings[1].Value = t0.AddDays(1);
        var report = Core.Instance.GetReport(new ReportRequestParameters { ReportType = type, CancellationToken = CancellationToken.None });
        var row = Assert.Single(report.Rows);
        Assert.Equal((t0.AddHours(1), 250d), ((DateTime)row.Values[2], (double)row.Values[9]));
    }

    // the fees report lists the fee operations (it once asked for the PnL ones, its id mapped as the points report's)
    [Fact]
    public void FeesReport_ListsTheFees()
    {
        var t0 = new DateTime(2026, 4, 1, 0, 0, 0, DateTimeKind.Utc);
        fixture.Server.AddOperation("fee", -1.5, t0.AddHours(1));
        var type = fixture.Connection.BusinessObjects.ReportTypes.Single(r => r.Id == 40);
        (type.Settings[0].Value, type.Settings[1].Value) = (t0, t0.AddDays(1));
        var report = Core.Instance.GetReport(new ReportRequestParameters { ReportType = type, CancellationToken = CancellationToken.None });
        Assert.Equal(-1.5, (double)Assert.Single(report.Rows).Values[9]);
    }

    // order comment: the limit form's comment goes out as the client order id and comes back as the order's comment (the
    // setting was once made under the post-only setting's name, so it was never read)
    [Fact]
    public void LimitOrder_FormComment_BecomesTheOrdersComment()
    {
        var form = new QuaroTro.API.QuavaBexLimitOrderType(TimeInForce.GTC).GetOrderSettings(null, null);
        form.Single(s => s.Name == "Comment").Value = "note-1";
        var placed = fixture.PlaceLimit(Side.Buy, 90, 0.01, form);
        Assert.Equal("note-1", WaitForOrder(placed.OrderId).Comment);
    }

    private MultiAssetBalanceCalculator Calculator(Side side, double price, double quantity)
    {
        var symbol = fixture.Connection.BusinessObjects.GetSymbol("BTC-USD");
        var calculator = fixture.Connection.OrderTypes.First().BalanceCalculatorFactory.Invoke(symbol, fixture.Account);
        calculator.Populate(Array.Empty<SettingItem>(), new PlaceOrderRequestParameters
        {
            Symbol = symbol, Account = fixture.Account, Side = side, OrderTypeId = OrderType.Limit, Price = price, Quantity = quantity
        });
        return Assert.IsAssignableFrom<MultiAssetBalanceCalculator>(calculator);
    }

    // balance calculator: the order entry's calculator (its order type's factory: the vendor's QuavaBex calculator) gives the
    // order's margin, price x quantity / the profile's leverage on the market: 0.5 BTC at 100 with leverage 5 takes 10 USD
    [Fact]
    public void OrderEntryCalculator_GivesTheOrdersMargin()
    {
        using var calculator = Calculator(Side.Buy, 100, 0.5);
        Assert.Equal(10, calculator.Total, 9);
    }

    // the leverage branch: a leverage change the exchange pushes with the profile reaches an open form's calculator (a sell
    // too takes USD margin), its margin reckoned again on the new leverage
    [Fact]
    public void OrderEntryCalculator_MarginFollowsTheLeverageChange()
    {
        using var calculator = Calculator(Side.Sell, 200, 0.5);
        Assert.Equal(20, calculator.Total, 9);
        try
        {
            fixture.Server.SetLeverage("BTC-USD", 10);
            QuaroTroTradingFixture.WaitFor(() => calculator.Total == 10, "the margin on leverage 10");
        }
        finally
        {
            fixture.Server.SetLeverage("BTC-USD", 5);
        }
        QuaroTroTradingFixture.WaitFor(() => calculator.Total == 20, "the margin on leverage 5 again");
    }

    // error path: an order the exchange refuses is refused with its message and nothing is listed
    [Fact]
    public void OrderBelowMinimum_RefusedWithTheExchangesMessage()
    {
        var refused = fixture.PlaceLimit(Side.Buy, 100, 0.0001);
        Assert.Equal(TradingOperationResultStatus.Failure, refused.Status);
        Assert.Equal("size below the minimum order", refused.Message);
    }
}
