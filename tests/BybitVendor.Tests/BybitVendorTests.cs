using TradingPlatform.BusinessLayer;

namespace BybitVendor.Tests;

[Collection(BybitCollection.Name)]
public sealed class BybitVendorTests
{
    private readonly BybitFixture fixture;

    public BybitVendorTests(BybitFixture fixture)
    {
        this.fixture = fixture;
    }

    [Fact]
    public void ConnectsAndDisconnects_WrongSecretRefused()
    {
        using var server = new ExchangeServers.BybitServer(BybitFixture.ApiKey, BybitFixture.Secret);
        BybitFixture.AddInstruments(server);
        var connection = BybitFixture.CreateConnection(server, BybitFixture.ApiKey, BybitFixture.Secret);
        Assert.True(connection.Connect().Success);
        Assert.Equal(ConnectionState.Connected, connection.State);
        connection.Disconnect();
        Assert.Equal(ConnectionState.Disconnected, connection.State);

        var wrong = BybitFixture.CreateConnection(server, BybitFixture.ApiKey, "other-secret");
        var refused = wrong.Connect();
        Assert.False(refused.Success);
        Assert.Equal("[auth] Invalid apikey or signature.", refused.Message);
        Assert.Equal(ConnectionState.Disconnected, wrong.State);
    }

    [Fact]
    public void ListsSymbols_AndLooksThemUp()
    {
        var ids = fixture.Connection.BusinessObjects.Symbols.Select(s => s.Id).OrderBy(id => id).ToArray();
        // the linear contract comes with its spot index
        Assert.Equal(new[] { ".BTCUSDT_INDEX", "BTCUSDT_SPOT", "BTCUSDT_SWAP", "ETHUSDT_SPOT" }, ids);

        var symbol = Core.Instance.GetSymbol(new GetSymbolRequestParameters { SymbolId = "ETHUSDT_SPOT" }, fixture.Connection.Id);
        Assert.Equal("ETH/USDT", symbol.Name);
        Assert.Equal("ETH", symbol.Product.Id);
        Assert.Equal("USDT", symbol.QuotingCurrency.Id);

        var found = Core.Instance.SearchSymbols(new SearchSymbolsRequestParameters
        {
            ConnectionId = fixture.Connection.Id,
            FilterName = "btc",
            SymbolTypes = new List<SymbolType> { SymbolType.Crypto }
        });
        Assert.Equal("BTCUSDT_SPOT", Assert.Single(found).Id);
    }

    [Fact]
    public void SubscribedSymbol_GetsQuotesAndTrades()
    {
        var symbol = fixture.Connection.BusinessObjects.GetSymbol("BTCUSDT_SPOT");
        var quotes = new List<Quote>();
        var trades = new List<Last>();
        QuoteHandler onQuote = (_, q) => { lock (quotes) quotes.Add(q); };
        LastHandler onLast = (_, l) => { lock (trades) trades.Add(l); };
        symbol.NewQuote += onQuote;
        symbol.NewLast += onLast;
        try
        {
            Assert.True(SpinWait.SpinUntil(() => fixture.Server.PublishOrderBook1("BTCUSDT", 100.5, 2, 101, 3) > 0
                && fixture.Server.PublishTrade("BTCUSDT", 100.75, 0.5, "Sell") > 0, 5000));
            Assert.True(SpinWait.SpinUntil(() => { lock (quotes) lock (trades) return quotes.Count > 0 && trades.Count > 0; }, 60000));

            Assert.Equal((100.5, 2d, 101d, 3d), (quotes[0].Bid, quotes[0].BidSize, quotes[0].Ask, quotes[0].AskSize));
            Assert.Equal((100.75, 0.5, AggressorFlag.Sell), (trades[0].Price, trades[0].Size, trades[0].AggressorFlag));
            Assert.Equal(100.75, symbol.Last);
        }
        finally
        {
            symbol.NewQuote -= onQuote;
            symbol.NewLast -= onLast;
        }
    }

    // a symbol subscribed after its book was published gets the current quote at once
    [Fact]
    public void LaterSubscriber_GetsTheCurrentQuote()
    {
        var symbol = fixture.Connection.BusinessObjects.GetSymbol("ETHUSDT_SPOT");
        fixture.Server.PublishOrderBook1("ETHUSDT", 1990, 2, 2010, 3);
        Quote quote = null;
        QuoteHandler onQuote = (_, q) => quote = q;
        symbol.NewQuote += onQuote;
        try
        {
            Assert.True(SpinWait.SpinUntil(() => quote != null, 60000), "no quote");
            Assert.Equal((1990d, 2d, 2010d, 3d), (quote.Bid, quote.BidSize, quote.Ask, quote.AskSize));
        }
        finally
        {
            symbol.NewQuote -= onQuote;
        }
    }

    [Fact]
    public void LoadsMinuteBars()
    {
        var symbol = fixture.Connection.BusinessObjects.GetSymbol("BTCUSDT_SPOT");
        var to = new DateTime(2024, 1, 2, 0, 10, 0, DateTimeKind.Utc);

        var bars = symbol.GetHistory(Period.MIN1, to.AddMinutes(-4), to).Cast<HistoryItemBar>().ToArray();

        Assert.Equal(5, bars.Length);
        Assert.Equal(to.AddMinutes(-4), bars[0].TimeLeft);
        Assert.Equal(to, bars[^1].TimeLeft);
        // the server's candle prices follow from their start time (stubs/ExchangeServers/BybitServer.cs)
        long k = new DateTimeOffset(to).ToUnixTimeMilliseconds() / 60_000;
        Assert.Equal((100 + k % 50, 100 + k % 50 + 1, 1 + k % 7), (bars[^1].Open, bars[^1].Close, bars[^1].Volume));
    }

    // the core lists the vendor's order types for a symbol; the last three only close a position (its SL/TP)
    [Fact]
    public void Symbol_ListsTheVendorsOrderTypes()
    {
        var symbol = fixture.Connection.BusinessObjects.GetSymbol("BTCUSDT_SWAP");
        var opening = new[] { OrderTypeBehavior.Market, OrderTypeBehavior.Limit, OrderTypeBehavior.Stop, OrderTypeBehavior.StopLimit, OrderTypeBehavior.TrailingStop };
        Assert.Equal(opening, symbol.GetAlowedOrderTypes(OrderTypeUsage.Order).Select(t => t.Behavior));
        var closing = new[] { OrderTypeBehavior.Stop, OrderTypeBehavior.Limit, OrderTypeBehavior.TrailingStop };
        Assert.Equal(opening.Concat(closing), symbol.GetAlowedOrderTypes(OrderTypeUsage.All).Select(t => t.Behavior));
    }

    [Fact]
    public void Account_PlacesAndCancelsLimitOrder()
    {
        var account = Assert.Single(fixture.Connection.BusinessObjects.Accounts);
        Assert.Equal(fixture.Server.UserId, account.Id);
        var symbol = fixture.Connection.BusinessObjects.GetSymbol("BTCUSDT_SPOT");

        // The vendor subscribes to its order updates on the private stream once connected.
        Assert.True(SpinWait.SpinUntil(() => fixture.Server.SubscribersOf("order").Length > 0, 60000));
        // The listed limit type's id (a hidden string: the marker of its accessor) reaches the vendor's limit branch.
        var limit = symbol.GetAlowedOrderTypes(OrderTypeUsage.Order).Single(t => t.Behavior == OrderTypeBehavior.Limit).Id;
        var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
        {
            Symbol = symbol,
            Account = account,
            Side = Side.Sell,
            OrderTypeId = limit,
            Price = 150,
            Quantity = 0.5,
            TimeInForce = TimeInForce.GTC
        });
        Assert.True(placed.Status == TradingOperationResultStatus.Success, placed.Message);
        Assert.Contains(placed.OrderId, fixture.Server.OpenOrderIds);
        Assert.True(SpinWait.SpinUntil(() => Core.Instance.GetOrderById(placed.OrderId) != null, 60000));
        var order = Core.Instance.GetOrderById(placed.OrderId);
        Assert.Equal((Side.Sell, 150d, 0.5), (order.Side, order.Price, order.TotalQuantity));

        // More than the wallet holds is refused by the server.
        var tooMuch = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
        {
            Symbol = symbol, Account = account, Side = Side.Sell, OrderTypeId = limit, Price = 150, Quantity = 1.6, TimeInForce = TimeInForce.GTC
        });
        Assert.Equal(TradingOperationResultStatus.Failure, tooMuch.Status);
        Assert.Equal("[order.create] Insufficient balance..", tooMuch.Message);

        var cancelled = Core.Instance.CancelOrder(new CancelOrderRequestParameters { Order = order });
        Assert.Equal(TradingOperationResultStatus.Success, cancelled.Status);
        Assert.DoesNotContain(placed.OrderId, fixture.Server.OpenOrderIds);
        Assert.True(SpinWait.SpinUntil(() => Core.Instance.GetOrderById(placed.OrderId) == null, 60000));
        // The order's 0.5 BTC is free again once the wallet's update arrives (the balance tests sell from all 2 BTC).
        var btc = ((CryptoAccount)account).Balances.Single(b => b.AssetId.StartsWith("BTC "));
        Assert.True(SpinWait.SpinUntil(() => btc.AvailableBalance == 2, 60000));
    }

    [Fact]
    public void LicenceRule_RefusedWithoutLicence()
    {
        // The vendor sets a licence rule (its name is a hidden string: the marker of its accessor) on: it holds only
        // where the user's licence grants it, and the licence server's stand-in grants nothing.
        const string licenceRule = "{냨}";
        var symbol = fixture.Connection.BusinessObjects.GetSymbol("BTCUSDT_SPOT");

        Assert.Null(Core.Instance.Licences.GetLicenceRuleItem(licenceRule));
        var check = Core.Instance.RulesManager.IsAllowed(licenceRule, symbol);
        Assert.Equal(TradingOperationStatus.NotAllowed, check.Status);
    }

    // a fill gives the platform its trade, with its fee (the exchange's taker rate, 0.001 of the fill's value); orders
    // that meet the published book fill there at once (a market sell at the bid, not the last trade; a limit buy above the
    // offer at the offer). On a server and account of its own (the fill changes the wallet other tests read).
    [Fact]
    public void SpotMarketSell_GivesATradeWithItsFee()
    {
        using var server = new ExchangeServers.BybitServer(BybitFixture.ApiKey, BybitFixture.Secret);
        BybitFixture.AddInstruments(server);
        server.SetBalance("ETH", 1);
        // the vendor makes a trade of an execution whose execType is its hidden name for a trade (its accessor's marker)
        server.TradeExecType = a.k.낒냦();
        var connection = BybitFixture.CreateConnection(server, BybitFixture.ApiKey, BybitFixture.Secret);
        Assert.True(connection.Connect().Success);
        try
        {
            var symbol = connection.BusinessObjects.GetSymbol("ETHUSDT_SPOT");
            Assert.True(SpinWait.SpinUntil(() => server.SubscribersOf("execution").Length > 0, 60000));
            server.PublishTrade("ETHUSDT", 2000, 1, "Buy");
            server.PublishOrderBook1("ETHUSDT", 1990, 5, 2010, 5);

            var market = symbol.GetAlowedOrderTypes(OrderTypeUsage.Order).Single(t => t.Behavior == OrderTypeBehavior.Market).Id;
            var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
            {
                Symbol = symbol, Account = connection.BusinessObjects.Accounts.Single(), Side = Side.Sell, OrderTypeId = market, Quantity = 0.5,
                TimeInForce = TimeInForce.IOC
            });
            Assert.True(placed.Status == TradingOperationResultStatus.Success, placed.Message);
            Assert.True(SpinWait.SpinUntil(() => connection.BusinessObjects.Trades.Any(t => t.OrderId == placed.OrderId), 60000), "no trade");
            var trade = connection.BusinessObjects.Trades.Single(t => t.OrderId == placed.OrderId);
            Assert.Equal((Side.Sell, 1990d, 0.5, "USDT"), (trade.Side, trade.Price, trade.Quantity, trade.Fee.AssetID));
            Assert.Equal(0.995, trade.Fee.Value, 9);

            var limit = symbol.GetAlowedOrderTypes(OrderTypeUsage.Order).Single(t => t.Behavior == OrderTypeBehavior.Limit).Id;
            var crossing = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
            {
                Symbol = symbol, Account = connection.BusinessObjects.Accounts.Single(), Side = Side.Buy, OrderTypeId = limit, Price = 2100, Quantity = 0.2,
                TimeInForce = TimeInForce.GTC
            });
            Assert.True(crossing.Status == TradingOperationResultStatus.Success, crossing.Message);
            Assert.True(SpinWait.SpinUntil(() => connection.BusinessObjects.Trades.Any(t => t.OrderId == crossing.OrderId), 60000), "no trade of the limit order");
            Assert.Equal((Side.Buy, 2010d, 0.2), connection.BusinessObjects.Trades.Where(t => t.OrderId == crossing.OrderId).Select(t => (t.Side, t.Price, t.Quantity)).Single());
        }
        finally
        {
            connection.Disconnect();
        }
    }

    // a contract's fills book into the settle coin's wallet: the open position's margin (0.02 x 30000 / 10) is
    // held, each fill's taker fee (0.001 of its value) is paid and the close realises its P/L (0.02 x 1000). On a server
    // and account of their own (the fills change the wallet other tests read).
    [Fact]
    public void LinearMarketOrder_OpensPosition_ThenClosed_WalletBooksMarginFeesAndPnl()
    {
        using var server = new ExchangeServers.BybitServer(BybitFixture.ApiKey, BybitFixture.Secret);
        BybitFixture.AddInstruments(server);
        server.SetBalance("USDT", 1019);
        var connection = BybitFixture.CreateConnection(server, BybitFixture.ApiKey, BybitFixture.Secret);
        Assert.True(connection.Connect().Success);
        try
        {
            var account = (CryptoAccount)Assert.Single(connection.BusinessObjects.Accounts);
            var contract = connection.BusinessObjects.GetSymbol("BTCUSDT_SWAP");
            Assert.True(SpinWait.SpinUntil(() => server.SubscribersOf("position").Length > 0 && server.SubscribersOf("wallet").Length > 0, 60000));
            server.PublishTrade("BTCUSDT", 30000, 1, "Buy");

            // the listed market type's id (the marker of its hidden accessor)
            var market = contract.GetAlowedOrderTypes(OrderTypeUsage.Order).Single(t => t.Behavior == OrderTypeBehavior.Market).Id;
            var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
            {
                Symbol = contract, Account = account, Side = Side.Buy, OrderTypeId = market, Quantity = 0.02, TimeInForce = TimeInForce.IOC
            });
            Assert.True(placed.Status == TradingOperationResultStatus.Success, placed.Message);
            Assert.True(SpinWait.SpinUntil(() => Core.Instance.Positions.Any(p => p.Symbol == contract), 60000));
            var position = Core.Instance.Positions.Single(p => p.Symbol == contract);
            Assert.Equal((Side.Buy, 0.02, 30000d), (position.Side, position.Quantity, position.OpenPrice));
            Assert.True(SpinWait.SpinUntil(() => account.TryGetAssetBalances("USDT (unified)", out var b) && Math.Round(b.TotalBalance, 6) == 1018.4, 60000),
                "fee: " + (account.TryGetAssetBalances("USDT (unified)", out var u) ? u.TotalBalance : double.NaN));
            Assert.True(account.TryGetAssetBalances("USDT (unified)", out var usdt));
            Assert.Equal(60, Math.Round(usdt.ReservedBalance, 6));

            server.PublishTrade("BTCUSDT", 31000, 1, "Buy");
            var closed = Core.Instance.ClosePosition(new ClosePositionRequestParameters { Position = position, CloseQuantity = position.Quantity });
            Assert.True(closed.Status == TradingOperationResultStatus.Success, closed.Message);
            Assert.True(SpinWait.SpinUntil(() => !Core.Instance.Positions.Any(p => p.Symbol == contract), 60000));
            Assert.True(SpinWait.SpinUntil(() => account.TryGetAssetBalances("USDT (unified)", out var b) && Math.Round(b.TotalBalance, 6) == 1037.78, 60000),
                "P/L: " + (account.TryGetAssetBalances("USDT (unified)", out var w) ? w.TotalBalance : double.NaN));
            Assert.Equal(0, Math.Round(usdt.ReservedBalance, 6));
        }
        finally
        {
            connection.Disconnect();
        }
    }
}
