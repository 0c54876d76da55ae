using TradingPlatform.BusinessLayer;

namespace DeltaVendor.Tests;

[Collection(DeltaCollection.Name)]
public sealed class DeltaVendorTests
{
    private readonly DeltaFixture fixture;

    public DeltaVendorTests(DeltaFixture fixture)
    {
        this.fixture = fixture;
    }

    [Fact]
    public void ConnectsAndDisconnects_WrongKeysRefusedWithTheExchangesMessage()
    {
        var connection = BehindGuardDeltaVendor.CreateConnection(fixture.Server.RestUrl, fixture.Server.StreamUrl, DeltaFixture.ApiKey, DeltaFixture.Secret);
        Assert.True(connection.Connect().Success);
        Assert.Equal(ConnectionState.Connected, connection.State);
        connection.Disconnect();
        Assert.Equal(ConnectionState.Disconnected, connection.State);

        var wrongKey = BehindGuardDeltaVendor.CreateConnection(fixture.Server.RestUrl, fixture.Server.StreamUrl, "other-key", DeltaFixture.Secret).Connect();
        Assert.False(wrongKey.Success);
        Assert.Contains("invalid_api_key", wrongKey.Message);

        var wrongSecret = BehindGuardDeltaVendor.CreateConnection(fixture.Server.RestUrl, fixture.Server.StreamUrl, DeltaFixture.ApiKey, "other-secret").Connect();
        Assert.False(wrongSecret.Success);
        Assert.Contains("Signature Mismatch", wrongSecret.Message);
    }

    [Fact]
    public void PositionsAndOrdersSnapshotFrames_AreNotTakenForUpdates()
    {
        var adapter = new global::DeltaVendor.API.DeltaStreamConnectionAdapterPrivate(new System.Text.Json.JsonSerializerOptions(), "Delta", DeltaFixture.ApiKey);
        foreach (var channel in new[] { "positions", "orders" })
            Assert.False(adapter.TryParseMessage($"{{\"type\":\"{channel}\",\"action\":\"snapshot\",\"result\":[]}}", out _, out _), channel);
        Assert.True(adapter.TryParseMessage("{\"type\":\"positions\",\"action\":\"update\"}", out _, out _));
    }

    [Fact]
    public void ListsSymbols_SearchesAndLooksThemUp()
    {
        var symbols = fixture.Connection.BusinessObjects.Symbols;
        var btc = symbols.Single(s => s.Id == "27");
        Assert.StartsWith("BTCUSD", btc.Name);
        Assert.Equal(SymbolType.Swap, btc.SymbolType);
        Assert.Equal(0.001, btc.LotSize);
        Assert.Equal(SymbolType.Crypto, symbols.Single(s => s.Id == "30").SymbolType);

        var found = Core.Instance.SearchSymbols(new SearchSymbolsRequestParameters { ConnectionId = fixture.Connection.Id, FilterName = "eth" });
        Assert.Equal(new[] { "29" }, found.Select(s => s.Id).ToArray());
        Assert.Same(btc, Core.Instance.GetSymbol(new GetSymbolRequestParameters { SymbolId = "27" }, fixture.Connection.Id));
        Assert.Null(Core.Instance.GetSymbol(new GetSymbolRequestParameters { SymbolId = "999" }, fixture.Connection.Id));
    }

    [Fact]
    public void SubscribedSymbolReceivesQuotesAndTradesOverTheStream()
    {
        var eth = fixture.Connection.BusinessObjects.GetSymbol("29");
        Quote quote = null;
        Last last = null;
        QuoteHandler onQuote = (_, q) => quote = q;
        LastHandler onLast = (_, l) => last = l;
        eth.NewQuote += onQuote;
        eth.NewLast += onLast;
        try
        {
            fixture.WaitFor(() => fixture.Server.SubscribersOf("l1_orderbook", "ETHUSD") > 0 && fixture.Server.SubscribersOf("all_trades", "ETHUSD") > 0, "the subscriptions");
            fixture.Server.PublishQuote("ETHUSD", 2000.5, 3, 2001, 4);
            fixture.Server.AddTrade("ETHUSD", DateTime.UtcNow, 2000.75, 2, true);
            fixture.WaitFor(() => quote != null && last != null, "the quote and the trade");

            Assert.Equal((2000.5, 3d, 2001d, 4d), (quote.Bid, quote.BidSize, quote.Ask, quote.AskSize));
            Assert.Equal((2000.75, 2d, AggressorFlag.Buy), (last.Price, last.Size, last.AggressorFlag));
        }
        finally
        {
            eth.NewQuote -= onQuote;
            eth.NewLast -= onLast;
        }
    }

    // a symbol subscribed after its quote was published gets the current quote at once
    [Fact]
    public void LaterSubscriberGetsTheCurrentQuote()
    {
        var spot = fixture.Connection.BusinessObjects.GetSymbol("30");
        fixture.Server.PublishQuote("BTC_USD", 100.5, 1, 101, 2);
        Quote quote = null;
        QuoteHandler onQuote = (_, q) => quote = q;
        spot.NewQuote += onQuote;
        try
        {
            fixture.WaitFor(() => quote != null, "the current quote");
            Assert.Equal((100.5, 101d), (quote.Bid, quote.Ask));
        }
        finally
        {
            spot.NewQuote -= onQuote;
        }
    }

    [Fact]
    public void LoadsMinuteBarsAggregatedFromTheExchangesTrades()
    {
        var btc = fixture.Connection.BusinessObjects.GetSymbol("27");
        var bars = btc.GetHistory(Period.MIN1, DeltaFixture.HistoryStart, DeltaFixture.HistoryStart.AddMinutes(5)).Cast<HistoryItemBar>().ToArray();

        Assert.Equal(2, bars.Length);
        Assert.Equal(DeltaFixture.HistoryStart, bars[0].TimeLeft);
        Assert.Equal((100d, 105d, 100d, 105d, 3d), (bars[0].Open, bars[0].High, bars[0].Low, bars[0].Close, bars[0].Volume));
        Assert.Equal((103d, 103d, 1d), (bars[1].Open, bars[1].Close, bars[1].Volume));
    }

    [Fact]
    public void AccountAndBalances_PlacesAndCancelsAnOrder_MarketOrderOpensAPosition()
    {
        var account = fixture.Connection.BusinessObjects.Accounts.Single();
        Assert.Equal(fixture.Server.UserId.ToString(), account.Id);
        Assert.Equal(1000, account.Balance);

        var btc = fixture.Connection.BusinessObjects.GetSymbol("27");
        var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
        {
            Symbol = btc, Account = account, Side = Side.Buy, OrderTypeId = OrderType.Limit, Price = 90, Quantity = 10, TimeInForce = TimeInForce.GTC
        });
        Assert.Equal(TradingOperationResultStatus.Success, placed.Status);
        fixture.WaitFor(() => Core.Instance.GetOrderById(placed.OrderId, fixture.Connection.Id) != null, "the order");
        var order = Core.Instance.GetOrderById(placed.OrderId, fixture.Connection.Id);
        Assert.Equal((90d, 10d, Side.Buy), (order.Price, order.TotalQuantity, order.Side));

        // the exchange holds the order's margin (10 contracts of 0.001 BTC at 90 USD)
        var usd = fixture.Connection.Vendor.GetCryptoAssetBalances(CancellationToken.None).Single(b => b.AssetId == "3");
        Assert.Equal((1000d, 1000 - 0.9), (usd.TotalBalance, Math.Round(usd.AvailableBalance, 6)));

        var cancelled = Core.Instance.CancelOrder(new CancelOrderRequestParameters { Order = order });
        Assert.Equal(TradingOperationResultStatus.Success, cancelled.Status);
        fixture.WaitFor(() => Core.Instance.GetOrderById(placed.OrderId, fixture.Connection.Id) == null, "the order to leave");
        Assert.Equal("cancelled", fixture.Server.Orders.Single(o => o["id"]!.ToString() == placed.OrderId)["state"]!.ToString());

        var market = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
        {
            Symbol = btc, Account = account, Side = Side.Buy, OrderTypeId = OrderType.Market, Quantity = 5
        });
        Assert.Equal(TradingOperationResultStatus.Success, market.Status);
        fixture.WaitFor(() => Core.Instance.GetPositionById("BTCUSD", fixture.Connection.Id) != null, "the position");
        var position = Core.Instance.GetPositionById("BTCUSD", fixture.Connection.Id);
        Assert.Equal((Side.Buy, 5d, 103d), (position.Side, position.Quantity, position.OpenPrice));
    }

    [Fact]
    public void BalancesAndTradesFollowFillsWithoutReconnect_TradeHistoryListsTheFills()
    {
        using var server = new ExchangeServers.DeltaServer(DeltaFixture.ApiKey, DeltaFixture.Secret);
        server.AddAsset(1, "BTC", "Bitcoin", 8);
        server.AddAsset(3, "USD", "US Dollar", 6);
        server.AddPerpetual(27, "BTCUSD", "Bitcoin Perpetual", 1, 3, 0.5, 0.001);
        server.SetBalance(3, 1000);
        server.AddTrade("BTCUSD", DateTime.UtcNow, 103, 1, true);
        var connection = BehindGuardDeltaVendor.CreateConnection(server.RestUrl, server.StreamUrl, DeltaFixture.ApiKey, DeltaFixture.Secret);
        Assert.True(connection.Connect().Success);
        try
        {
            var account = (CryptoAccount)connection.BusinessObjects.Accounts.Single();
            Assert.True(account.TryGetAssetBalances("3", out var usd));
            var btc = connection.BusinessObjects.GetSymbol("27");
            var from = DateTime.UtcNow.AddMinutes(-1);

            // a working limit order: the exchange holds its margin (10 contracts of 0.001 BTC at 90 USD)
            Assert.Equal(TradingOperationResultStatus.Success, Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
            {
                Symbol = btc, Account = account, Side = Side.Buy, OrderTypeId = OrderType.Limit, Price = 90, Quantity = 10, TimeInForce = TimeInForce.GTC
            }).Status);
            fixture.WaitFor(() => Math.Round(usd.ReservedBalance, 6) == 0.9, "the held margin");

            // bought 5 at 103, sold 5 at 110: 5 x 0.001 x 7 USD realized
            Assert.Equal(TradingOperationResultStatus.Success, Core.Instance.PlaceOrder(new PlaceOrderRequestParameters { Symbol = btc, Account = account, Side = Side.Buy, OrderTypeId = OrderType.Market, Quantity = 5 }).Status);
            server.AddTrade("BTCUSD", DateTime.UtcNow, 110, 1, true);
            Assert.Equal(TradingOperationResultStatus.Success, Core.Instance.PlaceOrder(new PlaceOrderRequestParameters { Symbol = btc, Account = account, Side = Side.Sell, OrderTypeId = OrderType.Market, Quantity = 5 }).Status);
            fixture.WaitFor(() => Math.Round(usd.TotalBalance, 6) == 1000.035, "the realized P/L");
            fixture.WaitFor(() => connection.BusinessObjects.Trades.Length == 2, "the fills as trades");
            Assert.Equal(new[] { (Side.Buy, 103d, 5d), (Side.Sell, 110d, 5d) }, connection.BusinessObjects.Trades.OrderBy(t => t.Price).Select(t => (t.Side, t.Price, t.Quantity)).ToArray());

            var history = Core.Instance.GetTrades(new TradesHistoryRequestParameters { From = from, To = DateTime.UtcNow.AddMinutes(1) }, connection.Id);
            Assert.Equal(new[] { 103d, 110d }, history.Select(t => t.Price).OrderBy(p => p).ToArray());
        }
        finally
        {
            connection.Disconnect();
        }
    }

    // orders that meet the exchange's best bid/offer fill there at once: a market buy takes the offer (105, not the
    // last trade 103) and the position holds its margin, a limit sell below the bid (100 < 104) fills at the bid and
    // closes the position, realizing 5 x 0.001 x (104 - 105) USD and freeing the margin. On a server and account of their own.
    [Fact]
    public void MarketAndCrossingLimitOrders_FillAtTheBestBidOrOffer()
    {
        using var server = new ExchangeServers.DeltaServer(DeltaFixture.ApiKey, DeltaFixture.Secret);
        server.AddAsset(1, "BTC", "Bitcoin", 8);
        server.AddAsset(3, "USD", "US Dollar", 6);
        server.AddPerpetual(27, "BTCUSD", "Bitcoin Perpetual", 1, 3, 0.5, 0.001);
        server.SetBalance(3, 1000);
        server.AddTrade("BTCUSD", DateTime.UtcNow, 103, 1, true);
        server.PublishQuote("BTCUSD", 104, 10, 105, 10);
        var connection = BehindGuardDeltaVendor.CreateConnection(server.RestUrl, server.StreamUrl, DeltaFixture.ApiKey, DeltaFixture.Secret);
        Assert.True(connection.Connect().Success);
        try
        {
            var account = (CryptoAccount)connection.BusinessObjects.Accounts.Single();
            Assert.True(account.TryGetAssetBalances("3", out var usd));
            var btc = connection.BusinessObjects.GetSymbol("27");

            Assert.Equal(TradingOperationResultStatus.Success, Core.Instance.PlaceOrder(new PlaceOrderRequestParameters { Symbol = btc, Account = account, Side = Side.Buy, OrderTypeId = OrderType.Market, Quantity = 5 }).Status);
            fixture.WaitFor(() => Core.Instance.GetPositionById("BTCUSD", connection.Id) != null, "the position");
            Assert.Equal(105d, Core.Instance.GetPositionById("BTCUSD", connection.Id).OpenPrice);
            // the open position holds its margin (5 contracts of 0.001 BTC at 105 USD)
            fixture.WaitFor(() => Math.Round(usd.ReservedBalance, 6) == 0.525, "the position's margin");

            Assert.Equal(TradingOperationResultStatus.Success, Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
            {
                Symbol = btc, Account = account, Side = Side.Sell, OrderTypeId = OrderType.Limit, Price = 100, Quantity = 5, TimeInForce = TimeInForce.GTC
            }).Status);
            fixture.WaitFor(() => Core.Instance.GetPositionById("BTCUSD", connection.Id) == null && Math.Round(usd.TotalBalance, 6) == 999.995 && usd.ReservedBalance == 0, "the close at the bid");
        }
        finally
        {
            connection.Disconnect();
        }
    }
}
