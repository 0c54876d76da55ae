using TradingPlatform.BusinessLayer;

namespace PoloniexVendor.Tests;

[Collection(PoloniexCollection.Name)]
public sealed class PoloniexVendorTests
{
    private readonly PoloniexFixture fixture;

    public PoloniexVendorTests(PoloniexFixture fixture)
    {
        this.fixture = fixture;
    }

    [Fact]
    public void Connects_ListsSymbolsAndAssets_WrongSecretRefusedWithTheExchangesMessage()
    {
        var symbols = fixture.Connection.BusinessObjects.Symbols;
        var eth = symbols.Single(s => s.Id == "148");
        Assert.Equal("ETH/BTC", eth.Name);
        Assert.Equal(SymbolType.Crypto, eth.SymbolType);
        Assert.Equal(4, symbols.Length);
        Assert.Contains(fixture.Connection.BusinessObjects.Assets, a => a.Id == "267" && a.Name == "ETH");

        var refused = BehindGuardPoloniexVendor.CreateConnection(fixture.Server.RestUrl, fixture.Server.StreamUrl, PoloniexFixture.ApiKey, "other-secret").Connect();
        Assert.False(refused.Success);
        Assert.Contains("Invalid API key/secret pair.", refused.Message);
    }

    [Fact]
    public void SubscribedSymbolReceivesQuotesBookAndTradesOverTheStream()
    {
        var ltc = fixture.Connection.BusinessObjects.GetSymbol("50");
        Quote quote = null;
        Last last = null;
        DOMQuote book = null;
        Level2Quote level2 = null;
        QuoteHandler onQuote = (_, q) => quote = q;
        LastHandler onLast = (_, l) => last = l;
        Level2Handler onLevel2 = (_, l2, dom) =>
        {
            book ??= dom;
            if (l2 != null)
                level2 = l2;
        };
        ltc.NewQuote += onQuote;
        ltc.NewLast += onLast;
        ltc.NewLevel2 += onLevel2;
        try
        {
            fixture.WaitFor(() => fixture.Server.SubscribersOf("BTC_LTC") > 0 && book != null && quote != null, "the subscription's book and first quote");
            Assert.Equal((0.0019, 10d, 0.0021, 10d), (quote.Bid, quote.BidSize, quote.Ask, quote.AskSize));
            Assert.Equal(0.0021, book.Asks.Single().Price);
            Assert.Equal(0.0019, book.Bids.Single().Price);

            fixture.Server.PublishBookChange("BTC_LTC", true, 0.00195, 7);
            fixture.Server.PublishTrade("BTC_LTC", DateTime.UtcNow, true, 0.0021, 4);
            fixture.WaitFor(() => quote.Bid == 0.00195 && last != null && level2 != null, "the book change and the trade");

            Assert.Equal(7, quote.BidSize);
            Assert.Equal((QuotePriceType.Bid, 0.00195, 7d), (level2.PriceType, level2.Price, level2.Size));
            Assert.Equal((0.0021, 4d), (last.Price, last.Size));
        }
        finally
        {
            ltc.NewQuote -= onQuote;
            ltc.NewLast -= onLast;
            ltc.NewLevel2 -= onLevel2;
        }
    }

    [Fact]
    public void LoadsCandlesMinuteBarsFromTradesAndTicks()
    {
        var eth = fixture.Connection.BusinessObjects.GetSymbol("148");
        var from = PoloniexFixture.HistoryStart;

        var candles = eth.GetHistory(Period.MIN5, from, from.AddMinutes(20)).Cast<HistoryItemBar>().ToArray();
        Assert.Equal(4, candles.Length);
        Assert.Equal((from.AddMinutes(5), 0.051, 0.052, 11d), (candles[1].TimeLeft, Math.Round(candles[1].Open, 6), Math.Round(candles[1].Close, 6), candles[1].Volume));

        var minutes = eth.GetHistory(Period.MIN1, from, from.AddMinutes(5)).Cast<HistoryItemBar>().ToArray();
        Assert.Equal(2, minutes.Length);
        Assert.Equal((from, 0.050, 0.052, 0.050, 0.052, 3d), (minutes[0].TimeLeft, minutes[0].Open, minutes[0].High, minutes[0].Low, minutes[0].Close, minutes[0].Volume));

        var ticks = eth.GetHistory(new HistoryRequestParameters
        {
            Symbol = eth,
            Aggregation = new HistoryAggregationTick(HistoryType.Last),
            FromTime = from,
            ToTime = from.AddMinutes(5)
        }).Cast<HistoryItemLast>().ToArray();
        Assert.Equal(new[] { 0.050, 0.052, 0.051 }, ticks.Select(t => t.Price).ToArray());
        Assert.Equal(from.AddSeconds(40), ticks[1].TimeLeft);
    }

    [Fact]
    public void SymbolOffersTheOrderTypesPlaceOrderHandles()
    {
        // Job: the connection's order types (GetAllowedOrderTypes) are market and limit with GTC, IOC, FOK; the limit id is placed below.
        var types = fixture.Connection.BusinessObjects.GetSymbol("148").GetAlowedOrderTypes();
        Assert.Equal(new[] { OrderType.Market, OrderType.Limit }, types.Select(t => t.Id));
        Assert.All(types, t => Assert.Equal(new[] { TimeInForce.GTC, TimeInForce.IOC, TimeInForce.FOK }, t.AllowedTifs));
    }

    [Fact]
    public void AccountsAndBalances_PlacesAndCancelsALimitOrder()
    {
        var accounts = fixture.Connection.BusinessObjects.Accounts;
        Assert.Equal(new[] { "EXCHANGE", "MARGIN" }, accounts.Select(a => a.Id).OrderBy(id => id).ToArray());
        var balances = fixture.Connection.Vendor.GetCryptoAssetBalances(CancellationToken.None);
        var btc = balances.Single(b => b.AssetId == "28");
        Assert.Equal((1.5, 0.5, 2d, 2d, 80000d), (btc.AvailableBalance, btc.ReservedBalance, btc.TotalBalance, btc.TotalInBTC, btc.TotalInUSD));

        var exchange = accounts.Single(a => a.Id == "EXCHANGE");
        var eth = fixture.Connection.BusinessObjects.GetSymbol("148");
        var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
        {
            Symbol = eth, Account = exchange, Side = Side.Buy, OrderTypeId = OrderType.Limit, Price = 0.04, Quantity = 2, TimeInForce = TimeInForce.GTC
        });
        Assert.Equal(TradingOperationResultStatus.Success, placed.Status);
        fixture.WaitFor(() => Core.Instance.GetOrderById(placed.OrderId, fixture.Connection.Id) != null, "the order");
        var order = Core.Instance.GetOrderById(placed.OrderId, fixture.Connection.Id);
        Assert.Equal((0.04, 2d, Side.Buy, "EXCHANGE"), (order.Price, order.TotalQuantity, order.Side, order.Account.Id));
        Assert.False(fixture.Server.Orders[long.Parse(placed.OrderId)].Margin);

        var cancelled = Core.Instance.CancelOrder(new CancelOrderRequestParameters { Order = order });
        Assert.Equal(TradingOperationResultStatus.Success, cancelled.Status);
        fixture.WaitFor(() => Core.Instance.GetOrderById(placed.OrderId, fixture.Connection.Id) == null, "the order to leave");
        Assert.Equal("Canceled", fixture.Server.Orders[long.Parse(placed.OrderId)].Status);

        // a second cancel is refused with the exchange's message
        var again = Core.Instance.CancelOrder(new CancelOrderRequestParameters { Order = order });
        Assert.Equal(TradingOperationResultStatus.Failure, again.Status);
        Assert.Contains("Invalid order number", again.Message);
    }

    [Fact]
    public void FilledMarginOrderBecomesATradeAndAPosition()
    {
        var margin = fixture.Connection.BusinessObjects.GetAccount("MARGIN");
        var eth = fixture.Connection.BusinessObjects.GetSymbol("148");
        var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
        {
            Symbol = eth, Account = margin, Side = Side.Buy, OrderTypeId = OrderType.Limit, Price = 0.05, Quantity = 3, TimeInForce = TimeInForce.GTC
        });
        Assert.True(placed.Status == TradingOperationResultStatus.Success, placed.Message);
        fixture.WaitFor(() => Core.Instance.GetOrderById(placed.OrderId, fixture.Connection.Id) != null, "the order");
        Assert.True(fixture.Server.Orders[long.Parse(placed.OrderId)].Margin);

        fixture.Server.Fill(long.Parse(placed.OrderId));
        fixture.WaitFor(() => fixture.Connection.BusinessObjects.Trades.Any(t => t.OrderId == placed.OrderId)
            && Core.Instance.GetPositionById("BTC_ETH", fixture.Connection.Id) != null
            && Core.Instance.GetOrderById(placed.OrderId, fixture.Connection.Id) == null, "the trade, the position and the order's end");

        var trade = fixture.Connection.BusinessObjects.Trades.Single(t => t.OrderId == placed.OrderId);
        Assert.Equal((0.05, 3d, Side.Buy, "MARGIN"), (trade.Price, trade.Quantity, trade.Side, trade.Account.Id));
        var position = Core.Instance.GetPositionById("BTC_ETH", fixture.Connection.Id);
        Assert.Equal((Side.Buy, 3d, 0.05, "148"), (position.Side, position.Quantity, position.OpenPrice, position.Symbol.Id));
    }

    [Fact]
    public void ExchangeBalances_ShowOnTheCryptoAccount_AndFollowAFill()
    {
        // Job: the fed balances are on the crypto account (EXCHANGE) from the connect on, and an exchange
        // order's fill moves them without a reconnect (the account channel's balance message "b").
        var exchange = Assert.IsType<CryptoAccount>(fixture.Connection.BusinessObjects.GetAccount("EXCHANGE"));
        bool Holds(string asset, double available) => exchange.TryGetAssetBalances(asset, out var b) && Math.Abs(b.AvailableBalance - available) < 1e-9;
        Assert.True(Holds("28", 1.5) && Holds("267", 10), "the balances at connect");
        try
        {
            var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
            {
                Symbol = fixture.Connection.BusinessObjects.GetSymbol("148"), Account = exchange, Side = Side.Buy, OrderTypeId = OrderType.Limit, Price = 0.05, Quantity = 2,
                TimeInForce = TimeInForce.GTC
            });
            Assert.Equal(TradingOperationResultStatus.Success, placed.Status);
            fixture.WaitFor(() => Core.Instance.GetOrderById(placed.OrderId, fixture.Connection.Id) != null, "the order");

            fixture.Server.Fill(long.Parse(placed.OrderId));
            // 2 ETH bought for 0.1 BTC and a fee of 0.0025 ETH
            fixture.WaitFor(() => Holds("267", 11.9975) && Holds("28", 1.4), "the balances after the fill");
        }
        finally
        {
            fixture.Server.SetBalance("BTC", 1.5, 0.5, 2);
            fixture.Server.SetBalance("ETH", 10, 0, 0.5);
        }
    }

    [Fact]
    public void OrdersPlacedWhileAFillsBalancesAreReadAgain_AreTaken()
    {
        // Job: after a fill's balance messages ("b") the vendor reads the balances again in the background; an order
        // placed meanwhile is signed with a nonce in turn with those reads (the exchange takes a key's nonces only rising).
        var exchange = fixture.Connection.BusinessObjects.GetAccount("EXCHANGE");
        int Reads() => fixture.Server.Commands.ToArray().Count(c => c == "returnCompleteBalances");
        try
        {
            for (var i = 0; i < 20; i++)
            {
                var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
                {
                    Symbol = fixture.Connection.BusinessObjects.GetSymbol("301"), Account = exchange, Side = Side.Buy, OrderTypeId = OrderType.Limit, Price = 100,
                    Quantity = 0.1, TimeInForce = TimeInForce.GTC
                });
                Assert.True(placed.Status == TradingOperationResultStatus.Success, placed.Message);
                var reads = Reads();
                fixture.Server.Fill(long.Parse(placed.OrderId));
                // the next order goes while the fill's second balance message is being read
                fixture.WaitFor(() => Reads() > reads, "the balances read again");
            }
        }
        finally
        {
            fixture.Server.SetBalance("USDT", 10000, 0, 0.25);
            fixture.Server.SetBalance("SOL", 4, 0, 0.008);
        }
    }

    [Fact]
    public void MarketBuy_FillsAtOnceAgainstTheHeldBook()
    {
        // Job: the platform's market order goes as an aggressive limit; the stand-in fills it against its book
        // at once, from the best ask (1 at 165.3, then 1 of the 5 at 165.35), not at the order's rate.
        var sol = fixture.Connection.BusinessObjects.GetSymbol("301");
        Quote quote = null;
        Level2Quote ask = null;
        QuoteHandler onQuote = (_, q) => quote = q;
        Level2Handler onLevel2 = (_, l2, _) => ask = l2?.PriceType == QuotePriceType.Ask ? l2 : ask;
        sol.NewQuote += onQuote;
        sol.NewLevel2 += onLevel2;
        try
        {
            fixture.WaitFor(() => quote?.Ask == 165.3, "the SOL quote");
            var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
            {
                Symbol = sol, Account = fixture.Connection.BusinessObjects.GetAccount("EXCHANGE"), Side = Side.Buy, OrderTypeId = OrderType.Market, Quantity = 2,
                TimeInForce = TimeInForce.GTC
            });
            Assert.Equal(TradingOperationResultStatus.Success, placed.Status);
            fixture.WaitFor(() => fixture.Connection.BusinessObjects.Trades.Count(t => t.OrderId == placed.OrderId) == 2
                && Core.Instance.GetOrderById(placed.OrderId, fixture.Connection.Id) == null, "the two fills and the order's end");

            var trades = fixture.Connection.BusinessObjects.Trades.Where(t => t.OrderId == placed.OrderId).OrderBy(t => t.Price).ToArray();
            Assert.Equal(new[] { (165.3, 1d), (165.35, 1d) }, trades.Select(t => (t.Price, t.Quantity)));
            fixture.WaitFor(() => quote.Ask == 165.35 && ask?.Price == 165.35 && ask.Size == 4, "the book's asks taken and reduced");
        }
        finally
        {
            sol.NewQuote -= onQuote;
            sol.NewLevel2 -= onLevel2;
            fixture.Server.SetBalance("USDT", 10000, 0, 0.25);
            fixture.Server.SetBalance("SOL", 4, 0, 0.008);
        }
    }

    [Fact]
    public void BuyFill_BalancesAgreeWithTheTradesFee_BtcValueKeepsItsFedRate()
    {
        // Job: 2 SOL bought at 165.275 with 10000 USDT and 4 SOL: the trade's fee is 0.0025 SOL, so USDT
        // 9669.45 and SOL 5.9975; SOL has no BTC_ pair and keeps its fed rate (0.002 BTC), USDT is 1/40000 BTC.
        var exchange = Assert.IsType<CryptoAccount>(fixture.Connection.BusinessObjects.GetAccount("EXCHANGE"));
        bool Holds(string asset, double available, double inBtc) => exchange.TryGetAssetBalances(asset, out var b)
            && Math.Abs(b.AvailableBalance - available) < 1e-9 && Math.Abs(b.TotalInBTC - inBtc) < 1e-9;
        try
        {
            var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
            {
                Symbol = fixture.Connection.BusinessObjects.GetSymbol("301"), Account = exchange, Side = Side.Buy, OrderTypeId = OrderType.Limit, Price = 165.275,
                Quantity = 2, TimeInForce = TimeInForce.GTC
            });
            Assert.Equal(TradingOperationResultStatus.Success, placed.Status);
            fixture.WaitFor(() => Core.Instance.GetOrderById(placed.OrderId, fixture.Connection.Id) != null, "the order");

            fixture.Server.Fill(long.Parse(placed.OrderId));
            fixture.WaitFor(() => Holds("214", 9669.45, 0.24173625) && Holds("300", 5.9975, 0.011995), "the balances after the fill");
            var fee = fixture.Connection.BusinessObjects.Trades.Single(t => t.OrderId == placed.OrderId).Fee;
            Assert.Equal(("300", 0.0025), (fee.AssetID, Math.Round(fee.Value, 9)));
        }
        finally
        {
            fixture.Server.SetBalance("USDT", 10000, 0, 0.25);
            fixture.Server.SetBalance("SOL", 4, 0, 0.008);
        }
    }
}
