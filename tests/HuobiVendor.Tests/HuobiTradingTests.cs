using System.Collections.Concurrent;
using HuobiGlobalFullVendor;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace HuobiVendor.Tests;

/// <summary>Advanced mode's derivative trading and the spot private order stream, against the same server.</summary>
public sealed partial class HuobiVendorTests
{
    private static readonly string Separator = global::HuobiGlobalVendor.ProtectedStrings.SignatureSeparator();

    /// <summary>The composite advanced mode builds for the derivative markets, from the same builders.</summary>
    private static HuobiTradingConnectors BuildDerivatives(bool ordersHistory = false, bool tradesHistory = false) => new(
        new ConnectionOptions { DerivativeAccountName = "Derivatives", LoadUserOrdersHistory = ordersHistory, LoadUserTradesHistory = tradesHistory },
        new HuobiFuturesTradingConnector(new HuobiTradingApifConnection(Settings.FuturesURI("HuobiGlobalVendor", "", HuobiFixture.ApiKey, HuobiFixture.Secret))),
        new HuobiSwapTradingConnector(new HuobiTradingApisConnection(Settings.SwapLinearURI("HuobiGlobalVendor", "", HuobiFixture.ApiKey, HuobiFixture.Secret))));

    private static HuobiTradingConnectors BuildReverse(bool ordersHistory) => new(new ConnectionOptions { LoadUserOrdersHistory = ordersHistory },
        new HuobiSwapReverseTradingConnector(new HuobiTradingApiiConnection(Settings.SwapInverseURI("HuobiGlobalVendor", "", HuobiFixture.ApiKey, HuobiFixture.Secret))));

    private static PlaceOrderRequestParameters Order(string symbol, Side side, string type, double quantity, double price = double.NaN) => new()
    {
        SymbolId = symbol, Side = side, OrderTypeId = type, Quantity = quantity, Price = price, TimeInForce = TimeInForce.GTC, CancellationToken = CancellationToken.None
    };

    private (HuobiTradingConnectors Vendor, ConcurrentQueue<Message> Messages) Connected(HuobiTradingConnectors vendor)
    {
        fixture.Server.SignatureSeparator = Separator;
        var messages = new ConcurrentQueue<Message>();
        vendor.NewMessage += (_, e) => messages.Enqueue(e.Message);
        Assert.True(HuobiFixture.Connect(vendor).Success);
        return (vendor, messages);
    }

    [Fact]
    public void Derivatives_AccountsPositions_AndPlaceCancel()
    {
        fixture.Server.SetMargin("linear", "BTC-USDT", 1000);
        var (vendor, messages) = Connected(BuildDerivatives());
        try
        {
            // One derivatives account, named by the setting (its id is a hidden string: a marker), holds the margins.
            var account = Assert.IsType<MessageCryptoAccount>(vendor.GetAccounts(CancellationToken.None).Single());
            Assert.Equal(("{냉}", "Derivatives", NettingType.MultiPosition), (account.AccountId, account.AccountName, account.NettingType));
            var usdt = vendor.GetCryptoAssetBalances(CancellationToken.None).Single(b => b.AssetId == "USDT");
            Assert.Equal(("{냉}", 1000d, 1000d), (usdt.AccountId, usdt.TotalBalance, usdt.AvailableBalance));

            var placed = vendor.PlaceOrder(Order("BTC-USDT", Side.Buy, OrderType.Limit, 10, 95));
            Assert.Equal(TradingOperationResultStatus.Success, placed.Status);
            var pending = vendor.GetPendingOrders(CancellationToken.None).Single();
            Assert.Equal((placed.OrderId, "BTC-USDT", Side.Buy, 95d, 10d), (pending.OrderId, pending.SymbolId, pending.Side, pending.Price, pending.TotalQuantity));
            Assert.Equal(TradingOperationResultStatus.Success, vendor.CancelOrder(new CancelOrderRequestParameters { OrderId = placed.OrderId, CancellationToken = CancellationToken.None }).Status);
            Assert.Empty(vendor.GetPendingOrders(CancellationToken.None));
            Assert.Contains(messages.OfType<MessageCloseOrder>(), m => m.OrderId == placed.OrderId);

            // A market order fills at the last trade into a long position.
            fixture.Server.AddTrade("BTC-USDT", DateTime.UtcNow, 99.5, 1);
            Assert.Equal(TradingOperationResultStatus.Success, vendor.PlaceOrder(Order("BTC-USDT", Side.Buy, OrderType.Market, 5)).Status);
            var position = vendor.GetPositions(CancellationToken.None).Single();
            Assert.Equal(("BTC-USDT", "BTC-USDTLONG_Cross", "{냉}", Side.Buy, 5d, 99.5), (position.SymbolId, position.PositionId, position.AccountId, position.Side, position.Quantity, position.OpenPrice));

            // Closed at 100.5: the profit (1 USDT on 5 contracts of 0.001 BTC) is booked into the margin account.
            fixture.Server.AddTrade("BTC-USDT", DateTime.UtcNow, 100.5, 1);
            Assert.Equal(TradingOperationResultStatus.Success, vendor.ClosePosition(new ClosePositionRequestParameters { PositionId = position.PositionId, CancellationToken = CancellationToken.None }).Status);
            Assert.Empty(vendor.GetPositions(CancellationToken.None));
            Assert.Equal(1000.005, fixture.Server.Margin("linear", "BTC-USDT"), 9);
        }
        finally
        {
            vendor.Disconnect();
        }
    }

    // Fault: a contract's market order (the exchange's "opponent" price) filled at the last trade (100), not against
    // the best bid/ask the server published for it: a buy of 6 takes the 5 the ask holds at 101, a sell the bid at 99.
    [Fact]
    public void Derivatives_MarketOrders_FillAgainstThePublishedBidAndAsk()
    {
        fixture.Server.SetMargin("inverse", "BTC-USD", 1000);
        var (vendor, messages) = Connected(BuildReverse(ordersHistory: false));
        try
        {
            fixture.Server.AddTrade("BTC-USD", DateTime.UtcNow, 100, 1);
            vendor.SubscribeSymbol(new SubscribeQuotesParameters("BTC-USD", SubscribeQuoteType.Quote));
            Assert.True(WaitFor(() => fixture.Server.PublishBbo("BTC-USD", 99, 10, 101, 5) == 1 && messages.OfType<Quote>().Any(q => q.Ask == 101)));
            Assert.Equal(TradingOperationResultStatus.Success, vendor.PlaceOrder(Order("BTC-USD", Side.Buy, OrderType.Market, 6)).Status);
            Assert.Equal(TradingOperationResultStatus.Success, vendor.PlaceOrder(Order("BTC-USD", Side.Sell, OrderType.Market, 2)).Status);
            Assert.Equal(new[] { (Side.Buy, 5d, 101d), (Side.Sell, 2d, 99d) },
                vendor.GetPositions(CancellationToken.None).OrderBy(p => p.Side).Select(p => (p.Side, p.Quantity, p.OpenPrice)));
        }
        finally
        {
            fixture.Server.PublishBbo("BTC-USD", 99, 10, 101, 10);
            foreach (var position in vendor.GetPositions(CancellationToken.None))
                vendor.ClosePosition(new ClosePositionRequestParameters { PositionId = position.PositionId, CancellationToken = CancellationToken.None });
            vendor.Disconnect();
        }
    }

    [Fact]
    public void SpotStream_FillsAndExchangeCancels_ReachTheCore()
    {
        var (vendor, messages) = Connected(HuobiFixture.BuildAdvanced());
        try
        {
            var placed = vendor.PlaceOrder(Order("btcusdt", Side.Buy, OrderType.Limit, 2, 90));
            fixture.Server.Fill(long.Parse(placed.OrderId), 0.5);
            Assert.True(WaitFor(() => messages.OfType<MessageTrade>().Any()));
            var trade = messages.OfType<MessageTrade>().Single();
            Assert.Equal((placed.OrderId, "btcusdt", Side.Buy, 90d, 0.5), (trade.OrderId, trade.SymbolId, trade.Side, trade.Price, trade.Quantity));
            Assert.True(WaitFor(() => messages.OfType<MessageOpenOrder>().Any(o => o.Status == OrderStatus.PartiallyFilled && o.FilledQuantity == 0.5)));

            fixture.Server.Fill(long.Parse(placed.OrderId), 1.5);
            Assert.True(WaitFor(() => messages.OfType<MessageCloseOrder>().Any(c => c.OrderId == placed.OrderId)));

            var other = vendor.PlaceOrder(Order("btcusdt", Side.Buy, OrderType.Limit, 1, 80));
            Assert.True(fixture.Server.ExchangeCancel(long.Parse(other.OrderId)));
            Assert.True(WaitFor(() => messages.OfType<MessageCloseOrder>().Any(c => c.OrderId == other.OrderId)));
        }
        finally
        {
            vendor.Disconnect();
        }
    }

    [Fact]
    public void SpotMarketOrder_IsClosedByItsFill_NotLeftOpen()
    {
        // Its fill on the private stream can come before the place's answer: an "opened" pushed after it stayed open.
        var (vendor, messages) = Connected(HuobiFixture.BuildAdvanced());
        try
        {
            var placed = vendor.PlaceOrder(Order("btcusdt", Side.Buy, OrderType.Market, 0.1));
            Assert.True(WaitFor(() => messages.OfType<MessageCloseOrder>().Any(c => c.OrderId == placed.OrderId)));
            Assert.DoesNotContain(messages.OfType<MessageOpenOrder>(), o => o.OrderId == placed.OrderId);
        }
        finally
        {
            vendor.Disconnect();
        }
    }

    [Fact]
    public void Futures_OrdersAreCancelledByTheirCoin_AndMarginIsChecked()
    {
        fixture.Server.SetMargin("futures", "BTC", 1);
        var (vendor, _) = Connected(BuildDerivatives());
        try
        {
            // 100 contracts of 100 USD at 100 need 100 BTC of margin at leverage 1.
            var refused = vendor.PlaceOrder(Order("BTC240628", Side.Sell, OrderType.Limit, 100, 100));
            Assert.Equal(("Insufficient margin available.", TradingOperationResultStatus.Failure), (refused.Message, refused.Status));

            var placed = vendor.PlaceOrder(Order("BTC240628", Side.Sell, OrderType.Limit, 1, 100));
            Assert.Equal(TradingOperationResultStatus.Success, placed.Status);
            Assert.Equal(TradingOperationResultStatus.Success, vendor.CancelOrder(new CancelOrderRequestParameters { OrderId = placed.OrderId, CancellationToken = CancellationToken.None }).Status);
            var again = vendor.CancelOrder(new CancelOrderRequestParameters { OrderId = placed.OrderId, CancellationToken = CancellationToken.None });
            Assert.Equal("Order not found", again.Message);
        }
        finally
        {
            vendor.Disconnect();
        }
    }

    private static OrdersHistoryRequestParameters LastMinutes() => new()
    {
        From = DateTime.UtcNow.AddMinutes(-1), To = DateTime.UtcNow.AddMinutes(1), CancellationToken = CancellationToken.None
    };

    [Fact]
    public void Derivatives_OrdersHistory_HoldsCancelledAndFilledOrders()
    {
        // Orders history of a linear swap over the part's history route: a cancelled limit and a filled market order.
        fixture.Server.SetMargin("linear", "BTC-USDT", 1000);
        var (vendor, _) = Connected(BuildDerivatives(ordersHistory: true));
        try
        {
            var limit = vendor.PlaceOrder(Order("BTC-USDT", Side.Sell, OrderType.Limit, 2, 150));
            vendor.CancelOrder(new CancelOrderRequestParameters { OrderId = limit.OrderId, CancellationToken = CancellationToken.None });
            fixture.Server.AddTrade("BTC-USDT", DateTime.UtcNow, 100, 1);
            var market = vendor.PlaceOrder(Order("BTC-USDT", Side.Buy, OrderType.Market, 1));

            var history = vendor.GetOrdersHistory(LastMinutes()).ToDictionary(o => o.OrderId);
            Assert.Equal((OrderStatus.Cancelled, Side.Sell, 150d, 2d), (history[limit.OrderId].Status, history[limit.OrderId].Side, history[limit.OrderId].Price, history[limit.OrderId].TotalQuantity));
            Assert.Equal((OrderStatus.Filled, "BTC-USDT", "{냉}"), (history[market.OrderId].Status, history[market.OrderId].SymbolId, history[market.OrderId].AccountId));
        }
        finally
        {
            foreach (var position in vendor.GetPositions(CancellationToken.None))
                vendor.ClosePosition(new ClosePositionRequestParameters { PositionId = position.PositionId, CancellationToken = CancellationToken.None });
            vendor.Disconnect();
        }
    }

    [Fact]
    public void Derivatives_OrdersHistory_ReadsEveryPage_AndOnlyWhenTheOptionIsOn()
    {
        // The route answers 50 orders a page: the 51st is on the second page. With the option off nothing is loaded.
        fixture.Server.SetMargin("inverse", "BTC-USD", 1000);
        var (vendor, _) = Connected(BuildReverse(ordersHistory: true));
        var (without, _) = Connected(BuildReverse(ordersHistory: false));
        try
        {
            var placed = Enumerable.Range(0, 51).Select(_ => vendor.PlaceOrder(Order("BTC-USD", Side.Buy, OrderType.Limit, 1, 50)).OrderId).ToList();
            // (The contract's market orders of another test may be in the minute's history too.)
            Assert.Subset(vendor.GetOrdersHistory(LastMinutes()).Select(o => o.OrderId).ToHashSet(), placed.ToHashSet());
            Assert.Empty(without.GetOrdersHistory(LastMinutes()));
        }
        finally
        {
            foreach (var order in vendor.GetPendingOrders(CancellationToken.None))
                vendor.CancelOrder(new CancelOrderRequestParameters { OrderId = order.OrderId, CancellationToken = CancellationToken.None });
            vendor.Disconnect();
            without.Disconnect();
        }
    }

    [Fact]
    public void Derivatives_TradesHistory_HoldsAMarketOrdersFill()
    {
        // Fills of a linear swap over the part's fills route (the part's DerivativeTrade reads them) as the account's trades.
        fixture.Server.SetMargin("linear", "BTC-USDT", 1000);
        var (vendor, _) = Connected(BuildDerivatives(tradesHistory: true));
        try
        {
            fixture.Server.AddTrade("BTC-USDT", DateTime.UtcNow, 102, 1);
            var placed = vendor.PlaceOrder(Order("BTC-USDT", Side.Sell, OrderType.Market, 3));
            var trade = vendor.GetTrades(new TradesHistoryRequestParameters { From = DateTime.UtcNow.AddMinutes(-1), To = DateTime.UtcNow.AddMinutes(1) })
                .Single(t => t.OrderId == placed.OrderId);
            Assert.Equal(("BTC-USDT", "{냉}", Side.Sell, 102d, 3d, "USDT"), (trade.SymbolId, trade.AccountId, trade.Side, trade.Price, trade.Quantity, trade.Fee.AssetID));
        }
        finally
        {
            foreach (var position in vendor.GetPositions(CancellationToken.None))
                vendor.ClosePosition(new ClosePositionRequestParameters { PositionId = position.PositionId, CancellationToken = CancellationToken.None });
            vendor.Disconnect();
        }
    }
}

public sealed partial class HuobiVendorTests
{
    // Job: the spot order entry's balance calculator (the part's HuobiSpotBalanceCalculator, the listed order type's factory: the vendor): a
    // buy spends the quote balance; 50 % of 1000 USDT at 100 buys 5 BTC, a total of 500 USDT.
    [Fact]
    public void SpotBalanceCalculator_BuysTheBalanceShareOfTheQuoteCurrency()
    {
        fixture.Server.SignatureSeparator = Separator;
        fixture.Server.SetBalance("usdt", 1000);
        var connection = BehindGuardHuobiVendor.CreateConnection();
        var result = connection.Connect();
        Assert.True(result.Success, result.Message);
        try
        {
            var symbol = connection.BusinessObjects.GetSymbol("btcusdt");
            var account = Assert.IsAssignableFrom<CryptoAccount>(connection.BusinessObjects.Accounts.Single(a => a.Id != "{냉}"));
            Assert.True(WaitFor(() => account.TryGetAssetBalances("USDT", out var usdt) && usdt.AvailableBalance == 1000));
            var limit = symbol.GetAlowedOrderTypes(OrderTypeUsage.Order).Single(t => t.Behavior == OrderTypeBehavior.Limit);
            using var calculator = limit.BalanceCalculatorFactory.Invoke(symbol, account);
            Assert.Equal("HuobiSpotBalanceCalculator", calculator?.GetType().Name);

            var form = new SettingItem[] { new SettingItemDouble("Quantity"), new SettingItemDouble("Total"), new SettingItemDouble("Balance percent") };
            var order = new PlaceOrderRequestParameters { Symbol = symbol, Account = account, Side = Side.Buy, OrderTypeId = limit.Id, Price = 100, Quantity = 0.1 };
            calculator.Populate(form, order);
            form.GetItemByName("Balance percent").Value = 50d;
            calculator.OnOrderSettingChanged("Balance percent", order);
            Assert.Equal((5d, 500d), ((double)form.GetItemByName("Quantity").Value, (double)form.GetItemByName("Total").Value));
        }
        finally
        {
            connection.Disconnect();
        }
    }
}

public sealed partial class HuobiVendorTests
{
    // Job: the coin-margined futures' orders and trades histories (their routes were never set) and the spot orders
    // history (the spot connector had none), as the core's connection loads them.
    [Fact]
    public void FuturesHistories_AndSpotOrdersHistory_ReachTheCore()
    {
        fixture.Server.SignatureSeparator = Separator;
        fixture.Server.SetMargin("futures", "BTC", 10);
        fixture.Server.SetBalance("usdt", 1000);
        var connection = BehindGuardHuobiVendor.CreateConnection();
        var result = connection.Connect();
        Assert.True(result.Success, result.Message);
        try
        {
            fixture.Server.AddTrade("BTC240628", DateTime.UtcNow, 100, 1);
            var future = connection.Vendor.PlaceOrder(Order("BTC240628", Side.Buy, OrderType.Market, 2));
            var spot = connection.Vendor.PlaceOrder(Order("btcusdt", Side.Buy, OrderType.Limit, 1, 50));
            Assert.Equal(TradingOperationResultStatus.Success, connection.Vendor.CancelOrder(new CancelOrderRequestParameters { OrderId = spot.OrderId, CancellationToken = CancellationToken.None }).Status);

            var orders = connection.GetOrdersHistory(LastMinutes()).ToDictionary(o => o.Id);
            Assert.Equal(("BTC240628", OrderStatus.Filled, 2d), (orders[future.OrderId].Symbol.Id, orders[future.OrderId].Status, orders[future.OrderId].TotalQuantity));
            Assert.Equal(("btcusdt", OrderStatus.Cancelled, 50d), (orders[spot.OrderId].Symbol.Id, orders[spot.OrderId].Status, orders[spot.OrderId].Price));
            var trade = connection.GetTrades(new TradesHistoryRequestParameters { From = DateTime.UtcNow.AddMinutes(-1), To = DateTime.UtcNow.AddMinutes(1) })
                .Single(t => t.OrderId == future.OrderId);
            Assert.Equal(("BTC240628", Side.Buy, 100d, 2d), (trade.Symbol.Id, trade.Side, trade.Price, trade.Quantity));
        }
        finally
        {
            foreach (var position in connection.Vendor.GetPositions(CancellationToken.None))
                connection.Vendor.ClosePosition(new ClosePositionRequestParameters { PositionId = position.PositionId, CancellationToken = CancellationToken.None });
            connection.Disconnect();
        }
    }
}

public sealed partial class HuobiVendorTests
{
    // The spot balances follow an order and its fill on the account-update topic, as the core's
    // connection holds them, without a reconnect.
    [Fact]
    public void SpotBalances_FollowAnOrderAndItsFill_WithoutReconnect()
    {
        fixture.Server.SignatureSeparator = Separator;
        fixture.Server.SetBalance("usdt", 1000);
        var connection = BehindGuardHuobiVendor.CreateConnection();
        var result = connection.Connect();
        Assert.True(result.Success, result.Message);
        try
        {
            var account = Assert.IsType<CryptoAccount>(connection.BusinessObjects.Accounts.Single(a => a.Id == fixture.Server.AccountId.ToString()));
            bool Holds(string asset, double available, double reserved) =>
                account.TryGetAssetBalances(asset, out var b) && Math.Abs(b.AvailableBalance - available) < 1e-9 && Math.Abs(b.ReservedBalance - reserved) < 1e-9;
            var btc = fixture.Server.Balance("btc", "trade");

            var placed = connection.Vendor.PlaceOrder(Order("btcusdt", Side.Buy, OrderType.Limit, 2, 90));
            Assert.Equal(TradingOperationResultStatus.Success, placed.Status);
            Assert.True(WaitFor(() => Holds("USDT", 820, fixture.Server.Balance("usdt", "frozen"))));

            fixture.Server.Fill(long.Parse(placed.OrderId), 2);
            Assert.True(WaitFor(() => Holds("USDT", 820, fixture.Server.Balance("usdt", "frozen")) && Holds("BTC", btc + 2, 0)));
        }
        finally
        {
            connection.Disconnect();
        }
    }

    // Fault: a spot market buy filled at the last trade (2400.25), not against the published best ask, and its request
    // carried the base quantity as the amount, which the exchange reads as the quote currency to spend (0.4 USDT). The
    // platform's Market Buy of 0.4 sends its value at the ask and takes 0.4 of the ask at 2400.5.
    [Fact]
    public void SpotMarketBuy_SpendsItsValueAtTheAsk_AndFillsAgainstTheBook()
    {
        fixture.Server.SignatureSeparator = Separator;
        fixture.Server.SetBalance("usdt", 1000);
        var connection = BehindGuardHuobiVendor.CreateConnection();
        var result = connection.Connect();
        Assert.True(result.Success, result.Message);
        var symbol = connection.BusinessObjects.GetSymbol("btcusdt");
        QuoteHandler onQuote = (_, _) => { };
        symbol.NewQuote += onQuote;
        try
        {
            fixture.Server.PublishTrade("btcusdt", 2400.25, 0.1, "buy");
            Assert.True(WaitFor(() => fixture.Server.PublishBbo("btcusdt", 2399.5, 1.2, 2400.5, 0.8) == 1 && symbol.Ask == 2400.5));
            var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
            {
                Symbol = symbol, Account = connection.BusinessObjects.Accounts.Single(a => a.Id == fixture.Server.AccountId.ToString()),
                Side = Side.Buy, OrderTypeId = OrderType.Market, Quantity = 0.4, TimeInForce = TimeInForce.GTC
            });
            Assert.Equal(TradingOperationResultStatus.Success, placed.Status);
            Assert.True(WaitFor(() => connection.BusinessObjects.Trades.Any(t => t.OrderId == placed.OrderId)));
            var trade = connection.BusinessObjects.Trades.Single(t => t.OrderId == placed.OrderId);
            Assert.Equal((Side.Buy, 2400.5, 0.4), (trade.Side, trade.Price, Math.Round(trade.Quantity, 9)));
            Assert.Equal(960.2, double.Parse((string)fixture.Server.Order(long.Parse(placed.OrderId))["amount"], System.Globalization.CultureInfo.InvariantCulture), 6);
        }
        finally
        {
            symbol.NewQuote -= onQuote;
            connection.Disconnect();
            fixture.Server.SetBalance("usdt", 1000);
        }
    }

    // A coin-margined future's market order reports its position to the core at once (no
    // reconnect), and the order that closes it ends it.
    [Fact]
    public void FuturesMarketOrder_ReportsItsPosition_WithoutReconnect()
    {
        fixture.Server.SignatureSeparator = Separator;
        fixture.Server.SetMargin("futures", "BTC", 10);
        var connection = BehindGuardHuobiVendor.CreateConnection();
        var result = connection.Connect();
        Assert.True(result.Success, result.Message);
        try
        {
            fixture.Server.AddTrade("BTC240628", DateTime.UtcNow, 100, 1);
            Assert.Equal(TradingOperationResultStatus.Success, connection.Vendor.PlaceOrder(Order("BTC240628", Side.Buy, OrderType.Market, 3)).Status);
            Assert.True(WaitFor(() => Core.Instance.Positions.Any(p => p.Connection == connection && p.Symbol.Id == "BTC240628")));
            var position = Core.Instance.Positions.Single(p => p.Connection == connection);
            Assert.Equal(("BTC240628LONG", Side.Buy, 3d, 100d), (position.Id, position.Side, position.Quantity, position.OpenPrice));

            Assert.Equal(TradingOperationResultStatus.Success, connection.Vendor.ClosePosition(new ClosePositionRequestParameters { PositionId = position.Id, CancellationToken = CancellationToken.None }).Status);
            Assert.True(WaitFor(() => !Core.Instance.Positions.Any(p => p.Connection == connection)));
        }
        finally
        {
            foreach (var position in connection.Vendor.GetPositions(CancellationToken.None))
                connection.Vendor.ClosePosition(new ClosePositionRequestParameters { PositionId = position.PositionId, CancellationToken = CancellationToken.None });
            connection.Disconnect();
        }
    }
}
