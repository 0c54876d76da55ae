using TradingPlatform.BusinessLayer;

namespace WooXVendorTests;

/// <summary>
/// The keyed connection's trading (WooXTradingVendor behind WooXVendor): account and balances, open orders and
/// positions, placing and cancelling orders, the order updates of the private stream. The vendor's order type ids are
/// hidden strings: the ids are the markers of their accessors.
/// </summary>
[Collection(WooXCollection.Name)]
public sealed class WooXTradingTests
{
    private const string Limit = "{LimitOrderType}";
    private const string Market = "{MarketOrderType}";
    private readonly WooXFixture fixture;

    public WooXTradingTests(WooXFixture fixture)
    {
        this.fixture = fixture;
    }

    private CryptoAccount Account => (CryptoAccount)Assert.Single(fixture.Connection.BusinessObjects.Accounts);

    private void WaitForStream() => WooXFixture.WaitFor(() => fixture.Server.PrivateSubscribers("executionreport") > 0, "the private stream");

    [Fact]
    public void Account_HasTheExchangesAccountAndBalances()
    {
        var account = Account;
        Assert.Equal(fixture.Server.AccountId, account.Id);
        // (other tests' fills may still be on their way: the balances are awaited to agree with the exchange's)
        WooXFixture.WaitFor(() => account.Balances.Any(b => b.AssetId == "USDT" && b.TotalBalance > 0) && account.Balances.Single(b => b.AssetId == "BTC") is var btc
            && btc.TotalBalance == fixture.Server.BalanceOf("BTC").Holding && btc.AvailableBalance == btc.TotalBalance - fixture.Server.BalanceOf("BTC").Frozen, "the balances");
    }

    [Fact]
    public void AccountLeverageSetting_ChangesTheExchangesLeverage()
    {
        WaitForStream();
        // the account's futures leverage is an editable info item (its id a hidden string: the marker)
        Assert.True(Account.AdditionalInfo.TryGetItem("{FuturesLeverageInfoId}", out var item));
        Assert.StartsWith("10", (string)item.Value);
        item.EditingInfo.SettingItem.Value = ((SettingItemSelector)item.EditingInfo.SettingItem).Items.Single(i => i.StartsWith("20"));
        item.EditingInfo.ValueChanged(item.EditingInfo.SettingItem);
        WooXFixture.WaitFor(() => Account.AdditionalInfo.TryGetItem("{FuturesLeverageInfoId}", out var changed) && ((string)changed.Value).StartsWith("20"), "the account's new leverage");
    }

    [Fact]
    public void LimitOrder_IsPlacedListedAtConnectAndCancelled()
    {
        WaitForStream();
        var spot = fixture.Connection.BusinessObjects.GetSymbol(WooXFixture.Spot);
        var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
        {
            Symbol = spot, Account = Account, Side = Side.Sell, OrderTypeId = Limit, Price = 150, Quantity = 0.5, TimeInForce = TimeInForce.GTC
        });
        Assert.True(placed.Status == TradingOperationResultStatus.Success, placed.Message);
        Assert.Contains(placed.OrderId, fixture.Server.OpenOrderIds);
        WooXFixture.WaitFor(() => Core.Instance.GetOrderById(placed.OrderId) != null, "the new order's report");
        var order = Core.Instance.GetOrderById(placed.OrderId);
        Assert.Equal((Side.Sell, 150d, 0.5), (order.Side, order.Price, order.TotalQuantity));
        WooXFixture.WaitFor(() => Account.Balances.Single(b => b.AssetId == "BTC").ReservedBalance == 0.5, "the reserve");

        // a new connection of the same keys lists the order among its open orders
        var second = fixture.CreateConnection("app-1", "key-1", "secret-1");
        Assert.True(second.Connect().Success);
        try
        {
            Assert.Contains(second.BusinessObjects.Orders, o => o.Id == placed.OrderId && o.Price == 150);
        }
        finally
        {
            second.Disconnect();
        }

        var cancelled = Core.Instance.CancelOrder(order);
        Assert.True(cancelled.Status == TradingOperationResultStatus.Success, cancelled.Message);
        Assert.DoesNotContain(placed.OrderId, fixture.Server.OpenOrderIds);
        WooXFixture.WaitFor(() => Core.Instance.GetOrderById(placed.OrderId) == null, "the cancel's report");
    }

    // the order entry's limit type (listed by the connection, it offered none) places a limit; its form's comment goes out as the order's tag
    [Fact]
    public void ListedLimitType_PlacesALimitWithItsFormsSettings()
    {
        WaitForStream();
        var limit = fixture.Connection.OrderTypes.Single(t => t.Behavior == OrderTypeBehavior.Limit);
        var request = new PlaceOrderRequestParameters
        {
            Symbol = fixture.Connection.BusinessObjects.GetSymbol(WooXFixture.Spot), Account = Account, Side = Side.Sell, OrderTypeId = limit.Id,
            Price = 160, Quantity = 0.2, TimeInForce = TimeInForce.GTC
        };
        request.AdditionalParameters = limit.GetOrderSettings(request, null);
        request.AdditionalParameters.OfType<SettingItemString>().Single().Value = "from-the-form";
        var placed = Core.Instance.PlaceOrder(request);
        Assert.True(placed.Status == TradingOperationResultStatus.Success, placed.Message);
        WooXFixture.WaitFor(() => Core.Instance.GetOrderById(placed.OrderId) != null, "the new order's report");
        var order = Core.Instance.GetOrderById(placed.OrderId);
        Assert.Equal((160d, 0.2, "from-the-form"), (order.Price, order.TotalQuantity, order.Comment));
        Assert.Same(limit, order.OrderType);
        Assert.True(Core.Instance.CancelOrder(order).Status == TradingOperationResultStatus.Success);
    }

    [Fact]
    public void FilledOrder_IsClosedAndReportedAsTradeWithNewBalances()
    {
        WaitForStream();
        var spot = fixture.Connection.BusinessObjects.GetSymbol(WooXFixture.Spot);
        var btcBefore = fixture.Server.BalanceOf("BTC").Holding;
        var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
        {
            Symbol = spot, Account = Account, Side = Side.Buy, OrderTypeId = Limit, Price = 100, Quantity = 0.25, TimeInForce = TimeInForce.GTC
        });
        Assert.True(placed.Status == TradingOperationResultStatus.Success, placed.Message);
        WooXFixture.WaitFor(() => Core.Instance.GetOrderById(placed.OrderId) != null, "the new order");

        fixture.Server.Fill(placed.OrderId);
        WooXFixture.WaitFor(() => Core.Instance.GetOrderById(placed.OrderId) == null, "the fill");
        WooXFixture.WaitFor(() => fixture.Connection.BusinessObjects.Trades.Any(t => t.OrderId == placed.OrderId), "the trade");
        var trade = fixture.Connection.BusinessObjects.Trades.Single(t => t.OrderId == placed.OrderId);
        Assert.Equal((Side.Buy, 100d, 0.25), (trade.Side, trade.Price, trade.Quantity));
        // the fee: 5 basis points of 25 USDT
        Assert.Equal(0.0125, trade.Fee.Value, 9);
        WooXFixture.WaitFor(() => Account.Balances.Single(b => b.AssetId == "BTC").TotalBalance == btcBefore + 0.25, "the new balance");
    }

    // the symbol's bid/ask follow the exchange's best bid and offer (bbo) over the stream; a spot market buy goes out as
    // its quantity at the ask (refused without an ask) and fills.
    [Fact]
    public void SpotSymbolsQuotesFollowTheBbo_AndAMarketBuyFills()
    {
        var connection = fixture.CreateConnection("app-quotes", "key-1", "secret-1");
        Assert.True(connection.Connect().Success);
        var spot = connection.BusinessObjects.GetSymbol(WooXFixture.Spot);
        Quote quote = null;
        QuoteHandler onQuote = (_, q) => quote = q;
        spot.NewQuote += onQuote;
        try
        {
            WooXFixture.WaitFor(() => fixture.Server.SubscribersOf(WooXFixture.Spot, WooXFixture.Protocol.QuoteTopic) > 0, "the quote subscription");
            fixture.Server.SetBook(WooXFixture.Spot, new[] { new[] { 131.0, 2 } }, new[] { new[] { 129.0, 3 } }, 2000);
            WooXFixture.WaitFor(() => quote?.Ask == 131, "the quote");
            fixture.Server.SetBook(WooXFixture.Spot, new[] { new[] { 122.0, 4 }, new[] { 121.0, 1 } }, new[] { new[] { 118.0, 6 }, new[] { 119.0, 2 } }, 3000);
            WooXFixture.WaitFor(() => quote.Ask == 121, "the next quote");
            Assert.Equal((119d, 2d, 121d, 1d), (quote.Bid, quote.BidSize, quote.Ask, quote.AskSize));
            Assert.Equal((119d, 121d), (spot.Bid, spot.Ask));

            fixture.Server.SetPrice(WooXFixture.Spot, 121);
            var from = DateTime.UtcNow.AddMinutes(-1);
            var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
            {
                Symbol = spot, Account = connection.BusinessObjects.Accounts.Single(), Side = Side.Buy, OrderTypeId = Market, Quantity = 0.1,
                TimeInForce = TimeInForce.IOC
            });
            Assert.True(placed.Status == TradingOperationResultStatus.Success, placed.Message);
            var trades = Core.Instance.GetTrades(new TradesHistoryRequestParameters { From = from, To = DateTime.UtcNow.AddMinutes(1) }, connection.Id);
            var trade = Assert.Single(trades, t => t.OrderId == placed.OrderId);
            Assert.Equal((Side.Buy, 121d), (trade.Side, trade.Price));
            Assert.Equal(0.1, trade.Quantity, 9);
        }
        finally
        {
            spot.NewQuote -= onQuote;
            connection.Disconnect();
        }
    }

    // a symbol watched after its book was set gets the held best bid and offer (it got none until the book was set again:
    // the buy was refused), and the market buy fills at the ask, not at the last trade.
    [Fact]
    public void QuoteSubscribedAfterTheBook_GetsTheBbo_AndAMarketBuyFillsAtTheAsk()
    {
        fixture.Server.SetBook(WooXFixture.Spot, new[] { new[] { 2501.0, 1 } }, new[] { new[] { 2499.0, 1 } }, 5000);
        fixture.Server.SetPrice(WooXFixture.Spot, 2500);
        var connection = fixture.CreateConnection("app-bbo", "key-1", "secret-1");
        Assert.True(connection.Connect().Success);
        var spot = connection.BusinessObjects.GetSymbol(WooXFixture.Spot);
        QuoteHandler onQuote = (_, _) => { };
        spot.NewQuote += onQuote;
        try
        {
            WooXFixture.WaitFor(() => spot.Ask == 2501 && spot.Bid == 2499, "the held bbo");
            var from = DateTime.UtcNow.AddMinutes(-1);
            var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
            {
                Symbol = spot, Account = connection.BusinessObjects.Accounts.Single(), Side = Side.Buy, OrderTypeId = Market, Quantity = 0.1,
                TimeInForce = TimeInForce.IOC
            });
            Assert.True(placed.Status == TradingOperationResultStatus.Success, placed.Message);
            var trade = Assert.Single(Core.Instance.GetTrades(new TradesHistoryRequestParameters { From = from, To = DateTime.UtcNow.AddMinutes(1) }, connection.Id), t => t.OrderId == placed.OrderId);
            Assert.Equal((Side.Buy, 2501d), (trade.Side, trade.Price));
            Assert.Equal(0.1, trade.Quantity, 9);
        }
        finally
        {
            spot.NewQuote -= onQuote;
            connection.Disconnect();
        }
    }

    [Fact]
    public void MarketOrderOnPerpetual_OpensPosition_ThenClosed()
    {
        WaitForStream();
        fixture.Server.SetPrice(WooXFixture.Perp, 200);
        var perp = fixture.Connection.BusinessObjects.GetSymbol(WooXFixture.Perp);
        var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
        {
            Symbol = perp, Account = Account, Side = Side.Buy, OrderTypeId = Market, Quantity = 2, TimeInForce = TimeInForce.IOC
        });
        Assert.True(placed.Status == TradingOperationResultStatus.Success, placed.Message);
        WooXFixture.WaitFor(() => Core.Instance.Positions.Any(p => p.Symbol == perp), "the position");
        var position = Core.Instance.Positions.Single(p => p.Symbol == perp);
        Assert.Equal((Side.Buy, 2d, 200d), (position.Side, position.Quantity, position.OpenPrice));

        var closed = Core.Instance.ClosePosition(new ClosePositionRequestParameters { Position = position, CloseQuantity = position.Quantity });
        Assert.True(closed.Status == TradingOperationResultStatus.Success, closed.Message);
        WooXFixture.WaitFor(() => !Core.Instance.Positions.Any(p => p.Symbol == perp), "the position's close");
    }

    [Fact]
    public void PositionTakeProfitAndStopLoss_AreSentTogether()
    {
        WaitForStream();
        fixture.Server.SetPrice("PERP_ETH_USDT", 200);
        var perp = fixture.Connection.BusinessObjects.GetSymbol("PERP_ETH_USDT");
        var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
        {
            Symbol = perp, Account = Account, Side = Side.Buy, OrderTypeId = Market, Quantity = 1, TimeInForce = TimeInForce.IOC
        });
        Assert.True(placed.Status == TradingOperationResultStatus.Success, placed.Message);
        WooXFixture.WaitFor(() => Core.Instance.Positions.Any(p => p.Symbol == perp), "the position");
        var position = Core.Instance.Positions.Single(p => p.Symbol == perp);
        Order[] Legs() => Core.Instance.Orders.Where(o => o.PositionId == position.Id).ToArray();

        var takeProfit = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
        {
            Symbol = perp, Account = Account, Side = Side.Sell, OrderTypeId = Limit, Price = 250, Quantity = 1, PositionId = position.Id
        });
        Assert.True(takeProfit.Status == TradingOperationResultStatus.Success, takeProfit.Message);
        WooXFixture.WaitFor(() => Legs().Length == 1, "the take-profit");
        var first = Legs()[0];
        Assert.Equal((250d, 1d), (first.Price, first.TotalQuantity));

        // the stop-loss replaces the pair: the take-profit is sent again with it
        var stopLoss = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
        {
            Symbol = perp, Account = Account, Side = Side.Sell, OrderTypeId = "{StopOrderType}", TriggerPrice = 150, Quantity = 1, PositionId = position.Id
        });
        Assert.True(stopLoss.Status == TradingOperationResultStatus.Success, stopLoss.Message);
        WooXFixture.WaitFor(() => Legs().Length == 2 && Legs().Any(o => o.TriggerPrice == 150) && Legs().Any(o => o.Price == 250), "the pair");
        Assert.DoesNotContain(first.Id, fixture.Server.OpenOrderIds);
    }

    [Fact]
    public void TradesHistory_HoldsTheAccountsFills()
    {
        WaitForStream();
        // (the sell takes the book's best bid)
        fixture.Server.SetBook(WooXFixture.Spot, new[] { new[] { 121.0, 1 } }, new[] { new[] { 120.0, 1 } }, 6000);
        var spot = fixture.Connection.BusinessObjects.GetSymbol(WooXFixture.Spot);
        var from = DateTime.UtcNow.AddMinutes(-1);
        var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
        {
            Symbol = spot, Account = Account, Side = Side.Sell, OrderTypeId = Market, Quantity = 0.1, TimeInForce = TimeInForce.IOC
        });
        Assert.True(placed.Status == TradingOperationResultStatus.Success, placed.Message);

        var trades = Core.Instance.GetTrades(new TradesHistoryRequestParameters { From = from, To = DateTime.UtcNow.AddMinutes(1) }, fixture.Connection.Id);
        var trade = Assert.Single(trades, t => t.OrderId == placed.OrderId);
        Assert.Equal((Side.Sell, 120d, 0.1), (trade.Side, trade.Price, trade.Quantity));
    }

    [Fact]
    public void PnL_TakesTheFeesAndGivesTheReturnOnMargin()
    {
        var perp = fixture.Connection.BusinessObjects.GetSymbol(WooXFixture.Perp);
        var pnl = Core.Instance.CalculatePnL(new PnLRequestParameters
        {
            Account = Account, Symbol = perp, Quantity = 2, Side = Side.Buy, OpenPrice = 100, ClosePrice = 110
        });
        // fees of 5 basis points on opening (0.1) and closing (0.11)
        Assert.Equal((20d, 19.79, -0.21), (pnl.GrossPnL.Value, Math.Round(pnl.NetPnL.Value, 9), Math.Round(pnl.Fee.Value, 9)));
        // the default formula (ROE): the gain on the margin at the account's leverage of 10 (20 of 20) was 10000 times that
        Assert.Equal(1, pnl.GrossPnL.ValuePercent, 9);
    }

    [Fact]
    public void WrongSecret_FailsTheConnectWithTheExchangesAnswer()
    {
        // the account request is refused: the connect ends with the server's message (it threw on the missing account)
        var result = fixture.CreateConnection("app-1", "key-1", "not-the-secret").Connect();
        Assert.False(result.Success);
        Assert.Contains("signature is invalid", result.Message);
    }
}
